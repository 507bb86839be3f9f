' Re-runs the after-update step on dependent cells in the same row when a test-result cell
' changes. Columns not listed here trigger nothing.
Imports EarthSoft.EDP
Imports EarthSoft.Common
Imports EarthSoft.EDP.Interfaces
Imports System.Windows.Forms

Partial Public Class OBSANORHandler
    Inherits EddCustomHandler

    Private Sub TestResults_Refresh(sender As Object, e As Object, edp As Object)

        ' The key is lowered before matching, so "Detect_Flag" still hits the first case. Because
        ' e and edp are late-bound, a missing member fails only at run time.
        Select Case e.Cell.Column.Key.ToLower
            Case "detect_flag"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reporting_detection_limit"))

            Case "lab_qualifiers"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"))

            Case "result_value"
                ' Both result_value and result_type_code refresh detect_flag.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))

            Case "result_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))

            Case "analysis_location"
                ' Changing analysis_location refreshes five lab-related cells in the order listed.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_name_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("qc_level"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_sample_id"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_matrix_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("dilution_factor"))
        End Select

    End Sub

End Class
