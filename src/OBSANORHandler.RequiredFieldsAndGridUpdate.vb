Imports EarthSoft.Common
Imports EarthSoft.EDP
Imports System.Net

Partial Public Class OBSANORHandler
    Inherits EarthSoft.EDP.EddCustomHandler


    ''''''''''''''''''''''''''''''''''
    ''''''''''' Table Expectations '''
    ''''''''''''''''''''''''''''''''''

    ''''''''''''' Table Cell Rules       ''''''''''''''''''''''''''''''''
    ''''''''''''' Table X -> Error	Field	TestAllVal1	Etc. -> Cells to Change   '''''''''''

    ''' ERR Cells to Change								   '''''''''
    Friend Sub ERR21(ByVal e As System.Data.DataColumnChangeEventArgs)

        With e.Row

            ' Parent sample is required only when parent_sample_code is empty, sample_type_code is
            ' filled and the package contains rt_sample_type. Every other path clears the flag, so
            ' fixing any one of these conditions removes an earlier error.
            If .IsNull("parent_sample_code") AndAlso Not .IsNull("sample_type_code") _
              AndAlso Efd.package.Tables.Contains("rt_sample_type") Then
                ' Rows.Find looks up by primary key, so rt_sample_type needs a key on
                ' sample_type_code. An unknown type returns Nothing and goes to the clear branch.
                Dim sampleType As DataRow = Efd.package.Tables("rt_sample_type").Rows.Find(.Item("sample_type_code"))
                ' needs_parent_sample is compared after upper-casing, so "y" and "Y" both make the
                ' parent required.
                If sampleType IsNot Nothing AndAlso sampleType.Item("needs_parent_sample").ToString.ToUpper = "Y" Then
                    AddError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.ParentSampleRequired)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.ParentSampleRequired)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.ParentSampleRequired)
            End If
        End With

    End Sub


    Friend Sub ERR22(ByVal e As System.Data.DataColumnChangeEventArgs)

        With e.Row
            ' Example: detect_flag "y", result_type_code "tic" and an empty result_value raise the
            ' error on detect_flag. The same row with type "SC", or with a result_value, clears
            ' it.
            If Not .IsNull("detect_flag") AndAlso Utilities.String.ToUpper(.Item("detect_flag")) = "Y" _
               AndAlso .IsNull("result_value") AndAlso Not .IsNull("result_type_code") _
               AndAlso (Utilities.String.ToUpper(.Item("result_type_code")) = "TRG" Or Utilities.String.ToUpper(.Item("result_type_code")) = "TIC") Then
                AddError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ConditionallyRequired)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ConditionallyRequired)
            End If
        End With
    End Sub

    Friend Sub ERR23(ByVal e As System.Data.DataColumnChangeEventArgs)

        ' The type starts empty, so a null result_type_code matches none of the three codes and
        ' the flag is cleared.
        Dim resultTypeCode As String = String.Empty
        With e.Row
            If Not .IsNull("result_type_code") Then
                resultTypeCode = Utilities.String.ToUpper(.Item("result_type_code").ToString)
            End If
            ' A reporting limit is required only for non-detects (detect_flag "N", any case) of
            ' type TRG, TIC or SC. Example: "n" with "SC" and no limit is flagged; "N" with "TRG"
            ' and a limit is cleared.
            If Not .IsNull("detect_flag") AndAlso Utilities.String.ToUpper(.Item("detect_flag")) = "N" Then
                If resultTypeCode = "TRG" OrElse resultTypeCode = "TIC" OrElse resultTypeCode = "SC" Then
                    If .IsNull("reporting_detection_limit") Then
                        AddError(e.Row, e.Row.Table.Columns("reporting_detection_limit"), EddErrors.InvalidReportingLimit)
                    Else
                        RemoveError(e.Row, e.Row.Table.Columns("reporting_detection_limit"), EddErrors.InvalidReportingLimit)
                    End If
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("reporting_detection_limit"), EddErrors.InvalidReportingLimit)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("reporting_detection_limit"), EddErrors.InvalidReportingLimit)
            End If
        End With

    End Sub

    Friend Sub ERR25(ByVal e As System.Data.DataColumnChangeEventArgs)

        ' Equals is case-sensitive, so "lb" or "fl" does not match. A null analysis_location also
        ' matches neither and takes the clearing branch.
        If e.Row.Item("analysis_location").ToString.Equals("LB") OrElse e.Row.Item("analysis_location").ToString().Equals("FL") Then
            '' These fields are Required
            If e.Row.IsNull("lab_name_code") Then
                ' Each of the five fields below is checked on its own, so only the empty ones
                ' carry the error.
                AddError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors.WhenAnalysisLocFIELDOrLABRequiredFields)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("lab_name_code"),
                            EddErrors.WhenAnalysisLocFIELDOrLABRequiredFields)
            End If

            If e.Row.IsNull("qc_level") Then
                AddError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.WhenAnalysisLocFIELDOrLABRequiredFields)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("qc_level"),
                            EddErrors.WhenAnalysisLocFIELDOrLABRequiredFields)
            End If

            If e.Row.IsNull("lab_sample_id") Then
                AddError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors.WhenAnalysisLocFIELDOrLABRequiredFields)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("lab_sample_id"),
                            EddErrors.WhenAnalysisLocFIELDOrLABRequiredFields)
            End If

            If e.Row.IsNull("lab_matrix_code") Then
                AddError(e.Row, e.Row.Table.Columns("lab_matrix_code"), EddErrors.WhenAnalysisLocFIELDOrLABRequiredFields)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("lab_matrix_code"),
                            EddErrors.WhenAnalysisLocFIELDOrLABRequiredFields)
            End If

            If e.Row.IsNull("dilution_factor") Then
                AddError(e.Row, e.Row.Table.Columns("dilution_factor"),
                         EddErrors.WhenAnalysisLocFIELDOrLABRequiredFields)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("dilution_factor"),
                            EddErrors.WhenAnalysisLocFIELDOrLABRequiredFields)
            End If
        Else
            ' All five flags are cleared when the location is neither LB nor FL. A row moved from
            ' LB to another location then loses errors raised earlier.
            RemoveError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors.WhenAnalysisLocFIELDOrLABRequiredFields)
            RemoveError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.WhenAnalysisLocFIELDOrLABRequiredFields)
            RemoveError(e.Row, e.Row.Table.Columns("lab_sample_id"),
                        EddErrors.WhenAnalysisLocFIELDOrLABRequiredFields)
            RemoveError(e.Row, e.Row.Table.Columns("lab_matrix_code"),
                        EddErrors.WhenAnalysisLocFIELDOrLABRequiredFields)
            RemoveError(e.Row, e.Row.Table.Columns("dilution_factor"),
                        EddErrors.WhenAnalysisLocFIELDOrLABRequiredFields)
        End If

    End Sub

    Friend Sub ERR27(ByVal e As System.Data.DataColumnChangeEventArgs)

        With e.Row
            ' Filling any one of these five datum fields makes datum_start_date required. When all
            ' five are null, the flag is cleared.
            If .Item("datum_value") IsNot DBNull.Value OrElse .Item("datum_unit") IsNot DBNull.Value OrElse
                .Item("step_or_linear") IsNot DBNull.Value OrElse .Item("datum_collection_method_code") IsNot DBNull.Value OrElse
                .Item("datum_desc") IsNot DBNull.Value Then
                If .Item("datum_start_date") Is DBNull.Value Then
                    AddError(e.Row, .Table.Columns("datum_start_date"), EddErrors.DatumStartDateDependency)
                Else
                    RemoveError(e.Row, .Table.Columns("datum_start_date"), EddErrors.DatumStartDateDependency)
                End If
            Else
                RemoveError(e.Row, .Table.Columns("datum_start_date"), EddErrors.DatumStartDateDependency)
            End If
        End With

    End Sub

    ''' <summary>
    ''' Each call checks the URL with a live HTTP HEAD request and waits for the reply. Validation
    ''' on this column therefore depends on network access and the remote server.
    ''' </summary>
    Friend Sub ERR_InvalidExternalUrl(ByVal e As DataColumnChangeEventArgs)
        Dim url As String
        Dim uriResult As Uri = Nothing
        Dim result As Boolean = False

        Dim request As WebRequest

        ' A null URL is not flagged and no request is sent.
        If e.Row.IsNull("external_url") Then
            RemoveError(e.Row, e.Column, EddErrors.InvalidExternalUrl)
            Exit Sub
        End If

        url = e.Row("external_url").ToString()
        If url.ToLower().StartsWith("proxy.") Then url = url.Substring(6)

        Try
            ' A relative or malformed address fails TryCreate, leaves result False and is flagged
            ' without any request.
            result = Uri.TryCreate(url, UriKind.Absolute, uriResult)
            If result Then
                request = WebRequest.Create(uriResult)
                request.Method = "HEAD"
                ' GetResponse throws on error statuses and on network failures. The cast throws
                ' for responses that are not HTTP. All of these land in the Catch and count as
                ' invalid.
                Using response As WebResponse = request.GetResponse() 'Get Response for the request
                    result = (DirectCast(response, HttpWebResponse).StatusCode = HttpStatusCode.OK)
                End Using
            End If
        Catch ex As Exception
            result = False
        End Try

        ' The flag goes on e.Column, the column whose change triggered the check.
        If result Then
            RemoveError(e.Row, e.Column, EddErrors.InvalidExternalUrl)
        Else
            AddError(e.Row, e.Column, EddErrors.InvalidExternalUrl)
        End If

    End Sub

    ''' <summary>
    ''' e is late-bound. The table behind the edited grid row selects one refresh routine, and
    ''' tables not listed here are ignored.
    ''' </summary>
    Public Overrides Sub Grid_AfterCellUpdate(sender As Object, e As Object, edp As Object)

        Try
            ' The cast fails if the grid row is not bound to a DataRowView. The Catch below then
            ' ends the call quietly.
            Dim TableName As String = CType(e.cell.row.listObject, DataRowView).DataView.Table.TableName

            If TableName = FieldResults.TableName Then
                FieldResults_Refresh(sender, e, edp)
            ElseIf TableName = FieldSample.TableName Then
                FieldSample_Refresh(sender, e, edp)
            ElseIf TableName = LabSample.TableName Then
                LabSample_Refresh(sender, e, edp)
            ElseIf TableName = Location.TableName Then
                Location_Refresh(sender, e, edp)
            ElseIf TableName = TestResults.TableName Then
                TestResults_Refresh(sender, e, edp)
            ElseIf TableName = TestResultsQC.TableName Then
                TestResultsQC_Refresh(sender, e, edp)
            ElseIf TableName = WaterLevel.TableName Then
                WaterLevel_Refresh(sender, e, edp)
            ElseIf TableName = Well.TableName Then
                Well_Refresh(sender, e, edp)
            End If
        Catch ex As Exception
            'Swallow exception - we can't trust event firing sequence. 
            'Event can fire while object is being deleted.
            Return
        End Try

    End Sub


    Private Sub FieldResults_Refresh(sender As Object, e As Object, edp As Object)
    End Sub

    ''' <summary>
    ''' Cells whose rules depend on the edited column are passed to edp.AfterCellUpdate one by one,
    ''' in the order listed.
    ''' </summary>
    Private Sub FieldSample_Refresh(sender As Object, e As Object, edp As Object)

        ' The column key is lower-cased, so case differences in the grid's keys do not stop a
        ' match.
        Select Case e.Cell.Column.Key.ToLower
            ' A change of sample type also sends sys_loc_code and parent_sample_code back through
            ' edp.AfterCellUpdate. The parent requirement in ERR21 depends on the type.
            Case "sample_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parent_sample_code"))

            ' sample_date and sys_loc_code are the two inputs ERR04 uses to build sys_sample_code,
            ' so that cell is passed on after either changes.
            Case "sample_date", "sys_loc_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_sample_code"))

        End Select

    End Sub

    Private Sub LabSample_Refresh(sender As Object, e As Object, edp As Object)

        Select Case e.Cell.Column.Key.ToLower
            ' Sample type, code, date and location are all inputs of ERR18. ERR21 also reads the
            ' type. A type change therefore resends every dependent cell.
            Case "sample_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parent_sample_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_sample_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))

            ' A new sys_sample_code can match a different stored sample, so the date and location
            ' are resent. ERR18 compares both against that sample.
            Case "sys_sample_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))

        End Select
    End Sub


End Class
