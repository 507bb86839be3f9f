' Validates rows of an electronic data deliverable as they are edited. Per-table change handlers
' look at which column changed and hand the row to shared ERRxx routines, which read the whole row
' and then add or clear an error, either on specific columns or on the row, through AddError and
' RemoveError. Each routine clears the error whenever its condition no longer holds, so running it
' again after an edit leaves the row showing only its current problems. Lookups try in-memory
' tables first, then the _dbLocations and _dbSamples caches, and only then query the database
' connection. Database results are written into those caches for later rows. ERR03 and ERR04 write
' derived values into the row instead of flagging errors.
Imports EarthSoft.EDP
Imports EarthSoft.Common.Data

Partial Public Class OBSANORHandler
    Inherits EddCustomHandler
#Region "Variables"

    'SECTION 3.1:  Check column entry

#Region "EZ Loader Validation"

    ''' <summary>
    ''' Column-change handler for location rows. The column name is lowercased, so the match ignores
    ''' case. Paired value/unit columns run both ERR01 and ERR06, so editing either half of a pair
    ''' re-checks the pair. total_depth and depth_unit only get the pair check, because they are not
    ''' among the fields that make coord_type_code and coord_identifier required.
    ''' </summary>
    Private Sub CheckLocation_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "datum_start_date", "datum_value", "datum_unit", "step_or_linear", "datum_collection_method_code", "datum_desc"
                ERR27(e)

            Case "coord_type_code", "coord_identifier", "observation_date", "source_scale", "subcontractor_name_code", "horz_datum_code", "horz_collect_method_code", "elev_datum_code", "elev_collect_method_code", "verification_code", "reference_point", "geometric_type_code", "rank"
                ERR01(e)

            Case "data_provider"
                ERR07(e)

            Case "elev_accuracy_value", "elev_accuracy_unit"
                ERR01(e)
                ERR06(e, "elev_accuracy_value", "elev_accuracy_unit")

            Case "horz_accuracy_value", "horz_accuracy_unit"
                ERR01(e)
                ERR06(e, "horz_accuracy_value", "horz_accuracy_unit")

            Case "surf_elev", "elev_unit"
                ERR01(e)
                ERR06(e, "surf_elev", "elev_unit")

            Case "total_depth", "depth_unit"
                ERR06(e, "total_depth", "depth_unit")

            ' A coordinate both makes the coordinate identifiers required (ERR01) and needs its
            ' partner coordinate (ERR05).
            Case "x_coord", "y_coord"
                ERR01(e)
                ERR05(e)
        End Select
    End Sub

    ''' <summary>
    ''' Only sys_loc_code is checked here, against known locations. The handlers that follow down to
    ''' CheckEquipment_v1 have the same shape for their own tables.
    ''' </summary>
    Private Sub CheckLocationParameter_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "sys_loc_code"
                ERR19(e)
        End Select
    End Sub

    Private Sub CheckWaterTable_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "sys_loc_code"
                ERR19(e)
        End Select
    End Sub

    Private Sub CheckDownholePoint_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "sys_loc_code"
                ERR19(e)
        End Select
    End Sub

    Private Sub CheckDrillActivity_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "sys_loc_code"
                ERR19(e)
        End Select
    End Sub

    Private Sub CheckLithology_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "sys_loc_code"
                ERR19(e)
        End Select
    End Sub

    Private Sub CheckWellConstruction_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "sys_loc_code"
                ERR19(e)
        End Select
    End Sub

    Private Sub CheckExtractionInjectionWells_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "sys_loc_code"
                ERR19(e)
        End Select
    End Sub

    Private Sub CheckPurge_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "sys_loc_code"
                ERR19(e)
        End Select
    End Sub

    Private Sub CheckBasicResults_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "sys_loc_code"
                ERR19(e)
        End Select
    End Sub

    Private Sub CheckGeoSample_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "sys_loc_code"
                ERR19(e)
        End Select
    End Sub

    Private Sub CheckEquipment_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "sys_loc_code"
                ERR19(e)
        End Select
    End Sub

    ''' <summary>
    ''' Well rows get both the datum-column checks used for locations and the location-existence
    ''' check.
    ''' </summary>
    Private Sub CheckWell_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "datum_start_date", "datum_value", "datum_unit", "step_or_linear", "datum_collection_method_code", "datum_desc"
                ERR27(e)
            Case "sys_loc_code"
                ERR19(e)
        End Select
    End Sub

#End Region

#Region "Test Batch"

    ' "ERR20 - if the record is not a comment line and one or both of the following conditions is met:
    '            it is a test batch row without a child test result record or test result QC record
    '              it is a test result record without a parent test batch record"
    Private Sub CheckTestBatch_v1(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
        ' Row-change handler. Detached rows belong to no table and are skipped.
        If e.Row.RowState <> DataRowState.Detached Then
            Dim sCrit As String
            ' TEST_CRITERIA is filled from the row's values in column order. Reordering the
            ' table's columns therefore changes which values land in the filter.
            sCrit = String.Format(TEST_CRITERIA, e.Row.ItemArray)
            ' When the formatted criterion contains "#", it is not used as a filter and the row's
            ' ERR20 state is left as it was.
            If sCrit.IndexOf("#") < 0 Then
                ' A batch is satisfied by a matching row in either the results table or the QC
                ' results table.
                If TestResults.Select(sCrit).Length > 0 OrElse TestResultsQC.Select(sCrit).Length > 0 Then
                    RemoveError(e.Row, EddErrors.ERR20) '"ERR20-The Field Test Batch record fails refential integrity to the Field_Sample_Test_Results table."
                Else
                    ' No matching row in either table, so the batch has no child results.
                    AddError(e.Row, EddErrors.ERR20) '"ERR20-The Field Test Batch record fails refential integrity to the Field_Sample_Test_Results table."
                End If
            End If
        End If
    End Sub

#End Region

#Region "Files"
    ''' <summary>
    ''' Only external_url is validated for file rows.
    ''' </summary>
    Private Sub CheckFiles_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "external_url"
                ERR_InvalidExternalUrl(e)
        End Select
    End Sub
#End Region

#End Region

#Region "Error Validations"
    'Check the following fields exist: observation_date, x_coord, y_coord, surf_elev, elev_unit, source_scale, subcontractor_name_code, horz_accuracy_value, horz_accuracy_unit, horz_datum_code, horz_collect_method_code, elev_accuracy_value, elev_accuracy_unit, elev_datum_code, elev_collect_method_code, verification_code, reference_point, geometric_type_code, rank. If any of these is present, the coord_type_code and the coord_identifier fields are required in the LOCATION table.
    Private Sub ERR01(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' If any one of the listed fields has a value, coord_type_code and coord_identifier become
        ' required, and each missing one is flagged on its own column. Example: x_coord=5,
        ' coord_type_code null and coord_identifier "A" puts ERR01 on coord_type_code and clears
        ' it from coord_identifier.
        With e.Row
            If Not .IsNull("observation_date") OrElse _
                    Not .IsNull("x_coord") OrElse _
                    Not .IsNull("y_coord") OrElse _
                    Not .IsNull("surf_elev") OrElse _
                    Not .IsNull("elev_unit") OrElse _
                    Not .IsNull("source_scale") OrElse _
                    Not .IsNull("subcontractor_name_code") OrElse _
                    Not .IsNull("horz_accuracy_value") OrElse _
                    Not .IsNull("horz_accuracy_unit") OrElse _
                    Not .IsNull("horz_datum_code") OrElse _
                    Not .IsNull("horz_collect_method_code") OrElse _
                    Not .IsNull("elev_accuracy_value") OrElse _
                    Not .IsNull("elev_accuracy_unit") OrElse _
                    Not .IsNull("elev_datum_code") OrElse _
                    Not .IsNull("elev_collect_method_code") OrElse _
                    Not .IsNull("verification_code") OrElse _
                    Not .IsNull("reference_point") OrElse _
                    Not .IsNull("geometric_type_code") OrElse _
                    Not .IsNull("rank") Then
                If .IsNull("coord_type_code") Then
                    AddError(e.Row, e.Row.Table.Columns("coord_type_code"), EddErrors.ERR01)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("coord_type_code"), EddErrors.ERR01)
                End If
                If .IsNull("coord_identifier") Then
                    AddError(e.Row, e.Row.Table.Columns("coord_identifier"), EddErrors.ERR01)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("coord_identifier"), EddErrors.ERR01)
                End If
            Else
                ' No triggering field is set, so both identifiers are cleared. This removes stale
                ' errors after the user blanks the coordinate fields.
                RemoveError(e.Row, e.Row.Table.Columns("coord_type_code"), EddErrors.ERR01)
                RemoveError(e.Row, e.Row.Table.Columns("coord_identifier"), EddErrors.ERR01)
            End If
        End With
    End Sub

    'This is the non-webconfig version (re 1.49)
    Private Sub ERR02(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' Codes are wrapped in pipes so that only a whole code can match. "E" becomes "|E|" and is
        ' found, while "EG" becomes "|EG|" and is not.
        Dim QualString As String = "|E|G|P|R|"
        With e.Row
            ' Flags reportable_result when the lab qualifier is one of the listed codes and
            ' reportable_result is YES. ToUpper makes both comparisons ignore case.
            If (Not (.Item("lab_qualifiers") Is DBNull.Value) AndAlso QualString.IndexOf("|" & .Item("lab_qualifiers").ToUpper & "|") >= 0) AndAlso _
                    (Not .Item("reportable_result") Is DBNull.Value AndAlso .Item("reportable_result").ToUpper = "YES") Then
                AddError(e.Row, e.Row.Table.Columns("reportable_result"), EddErrors.ERR02)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("reportable_result"), EddErrors.ERR02)
            End If
        End With
    End Sub

    'ERR03
    Private Sub ERR03(ByVal e As System.Data.DataColumnChangeEventArgs)
        'Added 4/4/2012
        With e.Row
            ' Comment rows are skipped. For other rows, water_level_elev is derived as
            ' historical_reference_elev minus water_level_depth.
            If Efd.IsCommentRow(e.Row) = False Then
                ' Both inputs must be non-empty and parse as Double. Otherwise water_level_elev is
                ' set to an empty string.
                Dim reference_elevation, water_level_depth As Double
                'Attempt to parse values
                If .Item("water_level_depth").ToString.Length > 0 AndAlso _
                        .Item("historical_reference_elev").ToString.Length > 0 AndAlso _
                        Double.TryParse(.Item("historical_reference_elev").ToString, reference_elevation) AndAlso _
                        Double.TryParse(.Item("water_level_depth").ToString, water_level_depth) Then
                    'Round to max length allowed
                    Dim len As Integer = CType(e.Row.Table.Columns("water_level_elev"), EddColumn).DefinedLength
                    Dim elevation As Double = reference_elevation - water_level_depth
                    ' The number of decimals is the column's DefinedLength minus the character
                    ' count of the integer part, so the result fits the column width. Example:
                    ' 100.5 - 12.25 = 88.25. The integer part "88" has 2 characters, so a length
                    ' of 8 rounds to 6 decimals and gives 88.25. A minus sign counts as one
                    ' character.
                    .Item("water_level_elev") = Math.Round(elevation, len - (Math.Truncate(elevation).ToString.Length))
                Else
                    .Item("water_level_elev") = String.Empty
                End If
            End If
        End With
    End Sub

    'ERR04
    Private Sub ERR04(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            Dim dtSampleDate As Date
            ' Generates sys_sample_code only when it is empty, sys_loc_code is present and
            ' sample_date parses. The code is the location, an underscore, then the date as 12
            ' digits: year, month, day, 24-hour hour and minute. Existing codes are never
            ' overwritten.
            If .Item("sys_sample_code").ToString.Length = 0 AndAlso _
                    .Item("sys_loc_code").ToString.Length > 0 AndAlso _
                    .Item("sample_date").ToString.Length > 0 AndAlso _
                    Date.TryParse(.Item("sample_date").ToString, dtSampleDate) Then
                .Item("sys_sample_code") = String.Format("{0}_{1}", .Item("sys_loc_code"), dtSampleDate.ToString("yyyyMMddHHmm"))
            End If
        End With
    End Sub

    'ERR05
    Private Sub ERR05(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            ' x and y must be given together. The missing one is flagged with the ERR01 code. Only
            ' when both are present or both are absent are errors on both columns cleared.
            If Not .IsNull("x_coord") AndAlso .IsNull("y_coord") Then
                AddError(e.Row, e.Row.Table.Columns("y_coord"), EddErrors.ERR01)
            ElseIf .IsNull("x_coord") AndAlso Not .IsNull("y_coord") Then
                AddError(e.Row, e.Row.Table.Columns("x_coord"), EddErrors.ERR01)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("x_coord"), EddErrors.ERR01)
                RemoveError(e.Row, e.Row.Table.Columns("y_coord"), EddErrors.ERR01)
            End If
        End With
    End Sub

    'ERR06
    Private Sub ERR06(ByVal e As System.Data.DataColumnChangeEventArgs, ByVal valueColumn As String, ByVal unitColumn As String)
        With e.Row
            ' Same rule as ERR05 for any value/unit pair named by the caller. Example:
            ' horz_accuracy_value=2 with horz_accuracy_unit null puts ERR01 on horz_accuracy_unit.
            If Not .IsNull(valueColumn) AndAlso .IsNull(unitColumn) Then
                AddError(e.Row, e.Row.Table.Columns(unitColumn), EddErrors.ERR01)
            ElseIf .IsNull(valueColumn) AndAlso Not .IsNull(unitColumn) Then
                AddError(e.Row, e.Row.Table.Columns(valueColumn), EddErrors.ERR01)
            Else
                RemoveError(e.Row, e.Row.Table.Columns(unitColumn), EddErrors.ERR01)
                RemoveError(e.Row, e.Row.Table.Columns(valueColumn), EddErrors.ERR01)
            End If
        End With
    End Sub

    ' "ERR07 - If the data_provider value is not a valid data_provider value. Valid values are in the data provider table or are non-lab companies in rt_company.
    Private Sub ERR07(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim val As String
        ' A null data_provider clears the error. A non-null value is checked in order: the
        ' DataProvider table, then the non-LAB companies in the package's rt_company table, then a
        ' database query. Single quotes are doubled so that values like O'Neil do not break the
        ' filter or the SQL.
        If Not e.Row.IsNull("data_provider") Then
            val = e.Row.Item("data_provider").ToString
            If DataProvider.Select(String.Format("data_provider='{0}'", val.Replace("'", "''"))).Length > 0 Then
                RemoveError(e.Row, e.Column, EddErrors.ERR07)
            Else
                ' Without a connection, a value missing from the DataProvider table is always an
                ' error, even though rt_company is never consulted.
                If Efd.package.Connection Is Nothing Then
                    AddError(e.Row, e.Column, EddErrors.ERR07)
                Else
                    If Efd.package.Tables("rt_company").Select(String.Format("company_code='{0}' and company_type <> 'LAB'", val.Replace("'", "''"))).Length > 0 Then
                        RemoveError(e.Row, e.Column, EddErrors.ERR07)
                    Else
                        If Efd.package.Connection.ExecuteScalar(String.Format("select company_code from rt_company where company_code='{0}' and company_type<>'LAB'", val.Replace("'", "''"))) Is Nothing Then
                            AddError(e.Row, e.Column, EddErrors.ERR07)
                        Else
                            RemoveError(e.Row, e.Column, EddErrors.ERR07)
                        End If
                    End If
                End If
            End If
        Else
            RemoveError(e.Row, e.Column, EddErrors.ERR07)
        End If
    End Sub

    ''' <summary>
    ''' Compares the given date field with the parent sample's sample_date and flags ERR09 when the
    ''' field is earlier. Nothing runs when LabSample is empty.
    ''' </summary>
    Private Sub ERR08_09_10(ByVal e As System.Data.DataColumnChangeEventArgs, ByVal date_field As String, ByVal relation As EddRelation)
        If LabSample.Rows.Count > 0 Then
            With e.Row
                'If the result_date_time field in the testresults table is less than the sample_date_time field in the Sample table,
                Try
                    ' sampleRow is kept between calls. It is looked up again through the relation
                    ' only when it is missing, detached, deleted, or has a different
                    ' sys_sample_code, so consecutive rows for the same sample skip the lookup.
                    If sampleRow Is Nothing OrElse _
                            sampleRow.RowState = DataRowState.Detached OrElse _
                            sampleRow.RowState = DataRowState.Deleted OrElse _
                            Not sampleRow.Item("sys_sample_code").ToString.Equals(.Item("sys_sample_code")) Then

                        sampleRow = relation.GetParentRow(e.Row)
                        If sampleRow Is Nothing Then
                            ' With no parent sample, the check ends and leaves any existing ERR09
                            ' state unchanged.
                            Exit Sub
                        End If
                    End If

                    ' The comparison is only made when both dates are non-null. Any exception, for
                    ' example CDate failing on an unparseable value, ends the check without
                    ' changing errors.
                    If .Item(date_field) IsNot DBNull.Value AndAlso sampleRow.Item("sample_date") IsNot DBNull.Value AndAlso _
                            CDate(.Item(date_field)) < CDate(sampleRow.Item("sample_date")) Then
                        AddError(e.Row, .Table.Columns(date_field), EddErrors.ERR09)
                    Else
                        RemoveError(e.Row, .Table.Columns(date_field), EddErrors.ERR09)
                    End If
                Catch ex As Exception
                End Try
            End With
        End If
    End Sub

    'ERR18 - Checks for not-null fields and if the sample_type_code is not Laboratory QC.
    Friend Sub ERR18(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim date_value As DateTime
        Dim lr As DataRow()
        With e.Row
            ' The check runs only when it is not disabled, a connection exists, type, code and
            ' date are all set, and the date parses. Otherwise all three related errors are
            ' cleared.
            If Not disableERR18 AndAlso Connection IsNot Nothing AndAlso _
                Not .IsNull("sample_type_code") AndAlso Not .IsNull("sys_sample_code") AndAlso Not .IsNull("sample_date") AndAlso _
                DateTime.TryParse(.Item("sample_date").ToString, date_value) Then
                ' An unknown sample type, or one whose class is LQ, needs no existing sample, so
                ' all three errors are cleared.
                lr = Efd.package.Tables("rt_sample_type").Select(String.Format("sample_type_code='{0}'", .Item("sample_type_code").ToString.Replace("'", "''")))
                'if the sample_type_code is unknown or is Laboratory QC, the sample does not need to exist
                If lr.Length = 0 OrElse lr(0).Item("sample_type_class").ToString.ToUpper = "LQ" Then
                    RemoveError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.ERR18)
                    RemoveError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.ERR18_Mismatch)
                    RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR18_Mismatch)
                Else
                    Dim sys_sample_code As String = .Item("sys_sample_code").ToString
                    ' _dbSamples caches database samples by sys_sample_code. Rows.Find requires
                    ' that column to be its primary key.
                    Dim dr As DataRow = _dbSamples.Rows.Find(sys_sample_code)
                    If dr IsNot Nothing Then
                        RemoveError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.ERR18)
                        If dr.Item("sample_date") IsNot DBNull.Value Then
                            ' Dates are compared by day only. The same day at a different time
                            ' still matches.
                            If date_value.Date.CompareTo(CDate(dr.Item("sample_date").ToString).Date) = 0 Then
                                RemoveError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.ERR18_Mismatch)
                            Else
                                AddError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.ERR18_Mismatch)
                            End If
                        Else
                            AddError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.ERR18_Mismatch)
                        End If
                        ' A null sys_loc_code never mismatches. The row value is uppercased before
                        ' comparing, and cached locations from the database are stored uppercased,
                        ' so the comparison ignores case.
                        If .IsNull("sys_loc_code") OrElse .Item("sys_loc_code").ToString.ToUpper = dr.Item("sys_loc_code").ToString Then
                            RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR18_Mismatch)
                        Else
                            AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR18_Mismatch)
                        End If
                    Else
                        ' Queries the database for the sample, limited to the connection's
                        ' facility.
                        Dim cmdSelectSample As String = String.Format("select sys_sample_code, sample_date, sys_loc_code from dt_sample where facility_id={0} and sys_sample_code='{1}'", Connection.FacilityId, sys_sample_code.Replace("'", "''"))
                        Dim scds As New DataSet
                        Connection.Fill(scds, "dt_sample", New SafeSqlString(cmdSelectSample))
                        If scds.Tables("dt_sample").Rows.Count > 0 Then
                            RemoveError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.ERR18)
                            Dim d As Object = scds.Tables("dt_sample").Rows(0).Item("sample_date")
                            Dim strLoc As String = scds.Tables("dt_sample").Rows(0).Item("sys_loc_code").ToString.ToUpper
                            ' Caches the found sample so later rows with the same code skip the
                            ' query. Samples that are not found are not cached and are queried
                            ' again each time.
                            _dbSamples.Rows.Add(sys_sample_code, d, strLoc)
                            If d IsNot DBNull.Value Then
                                If date_value.Date.CompareTo(CDate(d).Date) = 0 Then
                                    RemoveError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.ERR18_Mismatch)
                                Else
                                    AddError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.ERR18_Mismatch)
                                End If
                            Else
                                AddError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.ERR18_Mismatch)
                            End If
                            If .IsNull("sys_loc_code") OrElse .Item("sys_loc_code").ToString.ToUpper = strLoc Then
                                RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR18_Mismatch)
                            Else
                                AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR18_Mismatch)
                            End If
                        Else
                            ' The sample does not exist, so ERR18 goes on the code. Mismatch
                            ' errors are cleared because there is nothing to compare against.
                            AddError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.ERR18)
                            RemoveError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.ERR18_Mismatch)
                            RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR18_Mismatch)
                        End If
                    End If
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.ERR18)
                RemoveError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.ERR18_Mismatch)
                RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR18_Mismatch)
            End If
        End With
    End Sub

    'ERR19 - Checks sys_loc_code for location existence 
    Private Sub ERR19(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            ' Existence is checked in order: the file's Location table by primary key, then the
            ' _dbLocations cache, then a count query limited to the facility. With no connection
            ' or an empty code, the error is cleared without any lookup.
            If Connection IsNot Nothing AndAlso Not .IsNull("sys_loc_code") AndAlso .Item("sys_loc_code").ToString.Length > 0 Then
                Dim sys_loc_code As String = .Item("sys_loc_code").ToString
                If Location.Rows.Count > 0 Then
                    Dim rw As DataRow = Location.Rows.Find(sys_loc_code)
                    If rw IsNot Nothing Then
                        RemoveError(e.Row, e.Column, EddErrors.ERR19)
                        Exit Sub
                    End If
                End If

                ' _dbLocations stores both found (True) and not-found (False) results, so each
                ' code reaches the database at most once.
                If _dbLocations.ContainsKey(sys_loc_code) Then
                    If _dbLocations.Item(sys_loc_code) Then
                        RemoveError(e.Row, e.Column, EddErrors.ERR19)
                    Else
                        AddError(e.Row, e.Column, EddErrors.ERR19)
                    End If
                Else
                    Dim loccmd As String = String.Format("select count(*) from dt_location where facility_id={0} and sys_loc_code='{1}'", Connection.FacilityId, sys_loc_code.Replace("'", "''"))
                    Dim res As Object = Connection.ExecuteScalar(loccmd)
                    If res IsNot Nothing AndAlso CInt(res) > 0 Then
                        RemoveError(e.Row, e.Column, EddErrors.ERR19)
                        _dbLocations.Add(sys_loc_code, True)
                    Else
                        AddError(e.Row, e.Column, EddErrors.ERR19)
                        _dbLocations.Add(sys_loc_code, False)
                    End If
                End If
            Else
                RemoveError(e.Row, e.Column, EddErrors.ERR19)
            End If
        End With
    End Sub

    'ERR20 - if the record is not a comment line and one or both of the following conditions is met:
    '            it is a test batch row without a child test result record or test result QC record
    '              it is a test result record without a parent test batch record"
    Private Sub ERR20(ByVal row As DataRow)
        ' Skipped while loading and for detached rows, so errors are not set against partially
        ' loaded data.
        If IsLoading = True OrElse row.RowState = DataRowState.Detached Then Exit Sub
        ' Comment rows are exempt. When both result tables are empty the error is cleared, so a
        ' batch is only required to have children once some results exist.
        If Not Efd.IsCommentRow(row) AndAlso _
                TestResults.Rows.Count + TestResultsQC.Rows.Count > 0 Then
            ' Child rows are found through the Smp_Trs and Smp_TrsQc relations. A child in either
            ' relation satisfies the batch.
            If Smp_Trs.GetChildRows(row).Length > 0 OrElse _
                    Smp_TrsQc.GetChildRows(row).Length > 0 Then
                RemoveError(row, EddErrors.ERR04) '"ERR20-The Field Test Batch record fails refential integrity to the Field_Sample_Test_Results table."
            Else
                AddError(row, EddErrors.ERR04) '"ERR20-The Field Test Batch record fails refential integrity to the Field_Sample_Test_Results table."
            End If
        Else
            RemoveError(row, EddErrors.ERR04) '"ERR20-The Field Test Batch record fails refential integrity to the Field_Sample_Test_Results table."
        End If
    End Sub

#End Region
End Class
