' For a TestResultsQC row, hands dependent cells of the same row to edp.AfterCellUpdate whenever
' certain source columns change.
Imports EarthSoft.EDP
Imports System.Windows.Forms
Imports EarthSoft.Common
Imports EarthSoft.Common.DateTimes.DateTime
Imports EarthSoft.Common.DataTypes
Imports EarthSoft.Common.Views.Table
Imports System.Math
Imports OBSANOR.OBSANOR_QC_FILE2.TestResultsQC
Partial Public Class OBSANORHandler
    Inherits EarthSoft.EDP.EddCustomHandler

#Region "Data Validation"
    ''' <summary>
    ''' The parameters are typed Object, so e.Cell and edp.AfterCellUpdate are resolved at run time,
    ''' and the same sender goes with each forwarded cell.
    ''' </summary>
    Private Sub TestResultsQC_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)

        ' The key is lowercased before matching, so key case does not matter; unlisted columns do
        ' nothing.
        Select Case e.Cell.Column.Key.ToLower

            ' do when detect_flag updated
            Case "detect_flag"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reporting_detection_limit"))


            Case "lab_qualifiers"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"))


            ' Both result_value and result_type_code forward the row's detect_flag cell.
            Case "result_value"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))

            Case "result_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))

            Case "analysis_location"

                ' Five lab-related cells are forwarded, one call each, in this order.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_name_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("qc_level"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_sample_id"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_matrix_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("dilution_factor"))


        End Select
    End Sub

#End Region

End Class
