' Drives the grid and import behaviour of one EDD format: cell events re-run dependent cell
' updates and fill a Files row from a picked file, while mapping functions decide which child rows
' an EDD row produces and compute values for target rows. The Populate_ and Has functions only
' inspect the EDD row. GetTestID, GetSampleId and GetLiquidLimit look up or write keys using the
' dt_test and dt_sample tables in the target row's DataSet. GetTestID and GetAnalyticMethod keep
' state between calls, so consecutive rows of one test share one lookup. PopulatePreSamplingEdd
' separately fills the format's tables from planned sample data for a task.
Imports System.IO
Imports EarthSoft.Common.Data
Imports EarthSoft.EDP

Partial Public Class OBSANORHandler
    Inherits EddCustomHandler

#Region "Class-wide variables"

#End Region

    ''' <summary>
    ''' Column keys are lowercased before matching, so a key in any case is caught. Only depth and
    ''' historical reference elevation edits re-run AfterCellUpdate on the same row's
    ''' water_level_elev cell; other edits pass through untouched.
    ''' </summary>
    Private Sub WaterLevel_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Select Case e.Cell.Column.Key.ToLower
            Case "water_level_depth", "historical_reference_elev"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("water_level_elev")) 'run this after the user enters the depth cell
        End Select
    End Sub

    ''' <summary>
    ''' An edit to any of these datum fields re-runs AfterCellUpdate on the row's datum_start_date
    ''' cell, so the handling tied to that cell sees the new datum values.
    ''' </summary>
    Private Sub Well_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Select Case e.Cell.Column.Key.ToLower
            Case "datum_value", "datum_unit", "step_or_linear", "datum_collection_method_code", "datum_desc"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("datum_start_date"))
        End Select
    End Sub

#Region "Add Files"
    ''' <summary>
    ''' On Cancel the row is left exactly as it was. Otherwise the clicked cell holds just the file
    ''' name, while the full path goes to PopulatedFileFields for the remaining columns.
    ''' </summary>
    Public Overrides Sub Grid_ClickCellButton(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Using ofd As New System.Windows.Forms.OpenFileDialog
            ofd.Title = "Select File"
            ofd.Filter = "All Files (*.*)|*.*|PDF Files (*.pdf)|*.pdf|Image Files (*.jpg; *jpeg; *.bmp; *.png; *.gif)|*.jpg; *.jpeg; *.bmp; *.png; *.gif"
            If ofd.ShowDialog() = System.Windows.Forms.DialogResult.Cancel Then
                Exit Sub
            End If
            e.Cell.Value = IO.Path.GetFileName(ofd.FileName)
            PopulatedFileFields(e, ofd.FileName)
        End Using
    End Sub

    ''' <summary>
    ''' Fills file_type, file_date and content of the row holding cell e. A path that does not exist
    ''' clears all three to DBNull rather than leaving old values, which also covers a file removed
    ''' after it was picked.
    ''' </summary>
    Public Sub PopulatedFileFields(ByVal e As Object, ByVal filename As String)
        Dim cells As Object = e.cell.row.cells
        If Not File.Exists(filename) Then
            cells.Item("file_type").value = DBNull.Value
            cells.Item("file_date").value = DBNull.Value
            cells.Item("content").value = DBNull.Value
            Exit Sub
        End If

        ' file_type takes the lookup's own file_type value when the extension, leading dot
        ' included (for example .pdf), finds a lookup row. With no lookup or no match the raw
        ' extension is stored, and a name without extension stores an empty string.
        Dim fileTypeColumn As EddColumn = CType(Files.Columns("file_type"), EarthSoft.EDP.EddColumn)
        If fileTypeColumn.Lookup Is Nothing Then
            cells.Item("file_type").value = IO.Path.GetExtension(filename)
        Else
            Dim fileTypeRows As System.Data.DataRowView() = fileTypeColumn.Lookup.FindRows(IO.Path.GetExtension(filename))
            If fileTypeRows.Length > 0 Then
                cells.Item("file_type").value = fileTypeRows(0)("file_type")
            Else
                cells.Item("file_type").value = IO.Path.GetExtension(filename)
            End If
        End If

        ' This is the file's filesystem creation time in local time, not its last write time.
        cells.Item("file_date").value = IO.File.GetCreationTime(filename)

        ' content holds no file bytes: it is the Base64 of the UTF-16 little-endian bytes of the
        ' text edp.file:: followed by the full path, a marker pointing back to the file. Any
        ' exception here is swallowed, leaving content with whatever value it had.
        Try
            Dim encoding As New System.Text.UnicodeEncoding
            cells.item("content").value = Convert.ToBase64String(encoding.GetBytes("edp.file::" & filename))

        Catch ex As Exception
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' The dt_test alternate key of a result. A Structure, so an unset key compares field by field.
    ''' </summary>
    Private Structure TestAlternateKey
        Public sample_id As Integer
        Public analytic_method As String
        Public analysis_date As Date
        Public fraction As String
        Public test_type As String
    End Structure

    ''' <summary>
    ''' Key and test_id of the previous GetTestID call. A repeated key returns _test_id without
    ''' filtering dt_test again. Both start at their defaults: zero, Nothing and Date.MinValue.
    ''' </summary>
    Private groupingKey As TestAlternateKey
    Private _test_id As Integer
    ''' <summary>
    ''' Builds the dt_test alternate key for an EDD row and returns the matching test_id, or -1 when
    ''' dt_test has no match. Field result rows take the method from GetAnalyticMethod, the date
    ''' from result_date, and fixed fraction N and test type INITIAL. Other sections read all four
    ''' from their own columns.
    ''' </summary>
    Public Function GetTestID(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Integer
        Dim alternateKey As New TestAlternateKey()
        alternateKey.sample_id = GetSampleId(eddRow, targetRow)


        If eddRow.Table.TableName = "FieldResults_v1" Then
            alternateKey.analytic_method = GetAnalyticMethod(eddRow)
            ' CDate works on the column's text, so a null date (empty text) raises
            ' InvalidCastException instead of yielding a default date.
            alternateKey.analysis_date = CDate(eddRow("result_date").ToString)
            alternateKey.fraction = "N"
            alternateKey.test_type = "INITIAL"
        Else
            alternateKey.analytic_method = eddRow("lab_anl_method_name").ToString
            alternateKey.analysis_date = CDate(eddRow("analysis_date").ToString)
            alternateKey.fraction = eddRow("total_or_dissolved").ToString
            alternateKey.test_type = eddRow("test_type").ToString
        End If

        ' Structure Equals compares every field, so a change in any of the five parts, down to the
        ' seconds of the date, forces a new lookup.
        If Not groupingKey.Equals(alternateKey) Then
            groupingKey = alternateKey

            ' Single quotes in text parts are doubled for the RowFilter expression, so a method
            ' A'B becomes 'A''B'. In dt_test, a null analysis_date, fraction or test_type is
            ' folded to Date.MinValue or empty text. A row with a null fraction therefore matches
            ' a key whose fraction is empty.
            Dim filter As New Text.StringBuilder(255)
            filter.Append("sample_id = '" & alternateKey.sample_id & "' AND analytic_method = '" & alternateKey.analytic_method.Replace("'", "''") & "' ")
            filter.Append(String.Format(" and isnull(analysis_date, #0001-01-01 00:00:00#) = #{0}#", alternateKey.analysis_date.ToString("yyyy-MM-dd HH:mm:ss")))
            filter.Append(String.Format(" and isnull(fraction, '') = '{0}'", alternateKey.fraction.Replace("'", "''")))
            filter.Append(String.Format(" and isnull(test_type, '') = '{0}'", alternateKey.test_type.Replace("'", "''")))


            ' The filter is set on the table's shared DefaultView and stays on it after return.
            ' When several rows match, only the first one's test_id is used.
            Dim testDataView As DataView = targetRow.Table.DataSet.Tables("dt_test").DefaultView
            testDataView.RowFilter = filter.ToString

            If testDataView.Count > 0 Then
                _test_id = CInt(testDataView.Item(0)("test_id"))
            Else
                _test_id = -1
            End If
        End If

        Return _test_id
    End Function

    ''' <summary>
    ''' Returns the sample_id of the target dataset's dt_sample row whose sys_sample_code is this row's
    ''' sys_sample_code (its geo_sample_code where the section has none), or -1 when none matches.
    ''' </summary>
    Public Function GetSampleId(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Integer
        Dim codeColumn As String = If(eddRow.Table.Columns.Contains("sys_sample_code"), "sys_sample_code", "geo_sample_code")
        ' Quotes are doubled here too: a code X'1 gives the expression sys_sample_code = 'X''1'.
        ' When dt_sample holds duplicate codes, the first returned row wins.
        Dim samples As DataRow() = targetRow.Table.DataSet.Tables("dt_sample").Select(String.Format("sys_sample_code = '{0}'", eddRow(codeColumn).ToString.Replace("'", "''")))
        If samples.Length = 0 Then Return -1
        Return CInt(samples(0)("sample_id"))
    End Function

#Region "Populate Child Tables"

    ''' <summary>
    ''' The datum child row is created only when a start date is given; other datum columns alone do
    ''' not create it.
    ''' </summary>
    Public Function Populate_dt_measure_datum(ByVal eddRow As DataRow) As Boolean
        If eddRow.IsNull("datum_start_date") Then Return (False)
        Return (True)
    End Function

    ''' <summary>
    ''' True when any listed column is non-null. geo_sample_code is among them, so a row carrying a
    ''' geo sample code passes even when every property column is empty.
    ''' </summary>
    Public Function Populate_dt_static_props(ByVal eddRow As DataRow) As Boolean
        If Not eddRow("geo_sample_code") Is DBNull.Value OrElse
            Not eddRow("e") Is DBNull.Value OrElse
            Not eddRow("e_max") Is DBNull.Value OrElse
            Not eddRow("e_min") Is DBNull.Value OrElse
            Not eddRow("n") Is DBNull.Value OrElse
            Not eddRow("specific_gravity") Is DBNull.Value OrElse
            Not eddRow("w") Is DBNull.Value OrElse
            Not eddRow("opt_w") Is DBNull.Value OrElse
            Not eddRow("s") Is DBNull.Value OrElse
            Not eddRow("k") Is DBNull.Value OrElse
            Not eddRow("k_unit") Is DBNull.Value OrElse
            Not eddRow("unit_wt") Is DBNull.Value OrElse
            Not eddRow("sat_unit_wt") Is DBNull.Value OrElse
            Not eddRow("dry_unit_wt") Is DBNull.Value OrElse
            Not eddRow("dry_unit_wt_max") Is DBNull.Value OrElse
            Not eddRow("dry_unit_wt_min") Is DBNull.Value OrElse
            Not eddRow("density_unit") Is DBNull.Value OrElse
            Not eddRow("rel_density") Is DBNull.Value OrElse
            Not eddRow("rel_compaction") Is DBNull.Value OrElse
            Not eddRow("consistency") Is DBNull.Value OrElse
            Not eddRow("organic_carbon") Is DBNull.Value OrElse
            Not eddRow("organic_carbon_unit") Is DBNull.Value OrElse
            Not eddRow("material_type") Is DBNull.Value OrElse
            Not eddRow("geologic_unit_code") Is DBNull.Value Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Same pattern as Populate_dt_static_props, over the Atterberg limit columns; here too, a
    ''' geo_sample_code alone yields True.
    ''' </summary>
    Public Function Populate_dt_atterberg(ByVal eddRow As DataRow) As Boolean
        If Not eddRow("geo_sample_code") Is DBNull.Value OrElse
        Not eddRow("liquid_limit") Is DBNull.Value OrElse
            Not eddRow("plastic_limit") Is DBNull.Value OrElse
            Not eddRow("shrinkage_limit") Is DBNull.Value OrElse
            Not eddRow("flow_index") Is DBNull.Value OrElse
            Not eddRow("plasticity_index") Is DBNull.Value OrElse
            Not eddRow("activity") Is DBNull.Value Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' As a side effect, the target row gets its sample key: sample_id when that column exists,
    ''' otherwise sys_sample_code from geo_sample_code. The returned value is liquid_limit, or an
    ''' empty string when liquid_limit is null.
    ''' </summary>
    Public Function GetLiquidLimit(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        ' sample_id is resolved through GetSampleId, so it becomes -1 when dt_sample has no
        ' matching code. A target with neither column gets no key at all.
        If targetRow.Table.Columns.Contains("sample_id") Then
            targetRow("sample_id") = GetSampleId(eddRow, targetRow)
        ElseIf targetRow.Table.Columns.Contains("sys_sample_code") Then
            targetRow("sys_sample_code") = eddRow("geo_sample_code")
        End If
        Return eddRow.Item("liquid_limit").ToString
    End Function


    ''' <summary>
    ''' Both coord_identifier and coord_type_code must be present, plus at least one further
    ''' coordinate column. An identifier and a type alone return False.
    ''' </summary>
    Public Function Populate_dt_coordinate(ByVal eddRow As DataRow) As Boolean
        With eddRow
            If Not .IsNull("coord_identifier") AndAlso Not .IsNull("coord_type_code") Then
                If Not .IsNull("observation_date") OrElse
               Not .IsNull("x_coord") OrElse
               Not .IsNull("y_coord") OrElse
               Not .IsNull("surf_elev") OrElse
               Not .IsNull("elev_unit") OrElse
               Not .IsNull("source_scale") OrElse
               Not .IsNull("subcontractor_name_code") OrElse
               Not .IsNull("horz_accuracy_value") OrElse
               Not .IsNull("horz_accuracy_unit") OrElse
               Not .IsNull("horz_datum_code") OrElse
               Not .IsNull("horz_collect_method_code") OrElse
               Not .IsNull("elev_accuracy_value") OrElse
               Not .IsNull("elev_accuracy_unit") OrElse
               Not .IsNull("elev_datum_code") OrElse
               Not .IsNull("elev_collect_method_code") OrElse
               Not .IsNull("verification_code") OrElse
               Not .IsNull("reference_point") OrElse
               Not .IsNull("geometric_type_code") OrElse
               Not .IsNull("rank") Then Return (True)
            End If
        End With

        Return (False)
    End Function

    ''' <summary>
    ''' A well row is made when either depth to bedrock or top of casing elevation is given.
    ''' </summary>
    Public Function Populate_dt_well(ByVal eddRow As DataRow) As Boolean
        If Not eddRow.IsNull("depth_to_bedrock") OrElse
            Not eddRow.IsNull("top_casing_elev") Then
            Return (True)
        End If
        Return (False)
    End Function

    ''' <summary>
    ''' This predicate and the four after it each test a single column for a value, so the related
    ''' row is produced only when the EDD supplies that column.
    ''' </summary>
    Public Function HasSubfacilityCode(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("subfacility_code")
    End Function

    Public Function Populate_rt_company(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("subcontractor_name_code")
    End Function

    Public Function Populate_construct_contractor(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("construct_contractor")
    End Function

    Public Function Populate_lab_name_code(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("lab_name_code")
    End Function


    Public Function Populate_dt_well_segment(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("depth_to_top_of_screen")
    End Function

#End Region

#Region "Pre-Sampling EDD"

    ''' <summary>
    ''' Fills the format's tables for one task of the connection's facility and returns the
    ''' suggested package name. FieldOrLab is matched in lower case: field fills six tables, lab
    ''' fills two, and any other value fills nothing but still returns a name. Example: task T1,
    ''' FieldOrLab field, facility code F and format E give T1_field.F.E.
    ''' </summary>
    Public Overrides Function PopulatePreSamplingEdd(ByVal Efd As EddFormatDefinition, ByVal Pkg As EddPackage, ByVal TaskCode As String, ByVal FieldOrLab As String) As String

        ' The sample query serves both branches. The facility id is inserted as is, quotes in the
        ' task code are doubled, and comment comes back as null.
        Dim sql As String = "select s.sys_sample_code, s.parent_sample_code, s.sample_name, " & _
               "s.matrix_code as sample_matrix_code, s.sample_type_code, " & _
               "s.sample_source, s.sample_date, s.sys_loc_code, " & _
               "s.sampler, s.sampling_company_code, s.task_code, null as ""comment"" " & _
               "from dt_planned_sample s " & _
               "where s.facility_id = {0} and s.task_code = '{1}' "
        sql = String.Format(sql, Pkg.Connection.FacilityId, TaskCode.Replace("'", "''"))

        Dim tbl As EddTable
        Select Case FieldOrLab.ToLower()
            Case "field"
                tbl = Efd.Tables("FieldSample_v1")
                ' Each table is filled between InitializeLoad and FinalizeLoad, and every fill
                ' below keeps that order.
                tbl.InitializeLoad()
                Pkg.Connection.Fill(Efd, tbl.TableName, New SafeSqlString(sql))
                tbl.FinalizeLoad()

                ' Gives one result row per planned sample and per analyte of its method analyte
                ' groups. Only groups whose type contains FIELD, in any case, count, so a sample
                ' with no such group yields no result rows.
                sql = "select s.facility_id, s.task_code, s.sys_loc_code, " & _
                      "s.parent_sample_code, s.sys_sample_code, " & _
                      "s.sample_date as result_date, s.matrix_code as sample_matrix_code, " & _
                      "mag.cas_rn, a.chemical_name, s.sampling_company_code " & _
                      "from dt_planned_sample s " & _
                      "inner join dt_planned_test pt " & _
                      "on s.facility_id = pt.facility_id " & _
                      "and s.sample_id = pt.sample_id " & _
                      "left outer join dt_sample_plan_contract_method spcm " & _
                      "on pt.contract_method_id = spcm.contract_method_id " & _
                      "inner join rt_mth_anl_group_member mag " & _
                      "on pt.mth_anl_group_code = mag.method_analyte_group_code " & _
                      "inner join rt_mth_anl_group gr " & _
                      "on pt.mth_anl_group_code = gr.method_analyte_group_code " & _
                      "inner join rt_analyte a on" & _
                      " mag.cas_rn = a.cas_rn " & _
                      "where s.facility_id = {0} and s.task_code = '{1}' " & _
                      "and upper(gr.group_type) like '%FIELD%'" & _
                      "order by s.sys_loc_code, s.sys_sample_code"
                sql = String.Format(sql, Pkg.Connection.FacilityId, TaskCode.Replace("'", "''"))

                tbl = Efd.Tables("FieldResults_v1")
                tbl.InitializeLoad()
                Pkg.Connection.Fill(Efd, tbl.TableName, New SafeSqlString(sql))
                tbl.FinalizeLoad()

                tbl = Efd.Tables("Task_v1")
                tbl.InitializeLoad()
                Pkg.Connection.Fill(Efd, tbl.TableName, New SafeSqlString(String.Format("select * from dt_task where facility_id = {0} and task_code = '{1}'", Pkg.Connection.FacilityId, TaskCode.Replace("'", "''"))))
                tbl.FinalizeLoad()

                tbl = Efd.Tables("Location_v1")
                tbl.InitializeLoad()
                ' The inner joins to dt_well and dt_facility leave out planned locations that have
                ' no well record.
                Pkg.Connection.Fill(Efd, tbl.TableName, New SafeSqlString(String.Format("select distinct(l.sys_loc_code), l.*, f.coord_type_code, " & _
                                       "w.top_casing_elev " & _
                                       "from vw_location l " & _
                                       "inner join dt_well w on " & _
                                       "l.sys_loc_code = w.sys_loc_code " & _
                                       "inner join dt_facility f on l.facility_id = f.facility_id " & _
                                       "where l.sys_loc_code in (select ps.sys_loc_code from dt_planned_sample ps " & _
                                       "where ps.facility_id = {0} " & _
                                       "and ps.task_code = '{1}') " & _
                                       "order by l.sys_loc_code", Pkg.Connection.FacilityId, TaskCode.Replace("'", "''"))))
                tbl.FinalizeLoad()

                tbl = Efd.Tables("Well_v1")
                tbl.InitializeLoad()
                Pkg.Connection.Fill(Efd, tbl.TableName, New SafeSqlString(String.Format("select distinct(l.sys_loc_code), w.top_casing_elev from dt_location l " & _
                                       "inner join dt_well w on w.sys_loc_code = l.sys_loc_code where l.sys_loc_code in (select ps.sys_loc_code from dt_planned_sample ps " & _
                                       "where ps.facility_id = {0} " & _
                                       "and ps.task_code = '{1}') " & _
                                       "order by l.sys_loc_code", Pkg.Connection.FacilityId, TaskCode.Replace("'", "''"))))
                tbl.FinalizeLoad()

                tbl = Efd.Tables("Lithology_v1")
                tbl.InitializeLoad()
                Pkg.Connection.Fill(Efd, tbl.TableName, New SafeSqlString(String.Format("select * from dt_lithology where sys_loc_code in (select sys_loc_code from dt_planned_sample where facility_id = {0} and task_code = '{1}')", _
                                                                      Pkg.Connection.FacilityId, TaskCode.Replace("'", "''"))))
                tbl.FinalizeLoad()

            Case "lab"
                tbl = Efd.Tables("LabSample_v1")
                tbl.InitializeLoad()
                ' sql still holds the sample query built above, so it must be used here before it
                ' is replaced by the test query.
                Pkg.Connection.Fill(Efd, tbl.TableName, New SafeSqlString(sql))
                tbl.FinalizeLoad()

                ' Unlike the field branch, no group type filter applies. analysis_date is taken
                ' from the sample date, with a fixed analysis_location of LB. The left join leaves
                ' method, preservative and lab code null when a planned test has no contract
                ' method.
                sql = "select s.sys_sample_code, " & _
                      "spcm.analytic_method as lab_anl_method_name, " & _
                      "s.sample_date as analysis_date, " & _
                      "s.matrix_code as sample_matrix_code, " & _
                      "'LB' as analysis_location, " & _
                      "spcm.preservative, " & _
                      "mag.cas_rn, " & _
                      "a.chemical_name, " & _
                      "spcm.contractor_code as lab_name_code " & _
                      "from dt_planned_sample s " & _
                      "inner join dt_planned_test pt " & _
                      "on s.facility_id = pt.facility_id " & _
                      "and s.sample_id = pt.sample_id " & _
                      "left outer join dt_sample_plan_contract_method spcm " & _
                      "on pt.contract_method_id = spcm.contract_method_id " & _
                      "inner join rt_mth_anl_group_member mag " & _
                      "on pt.mth_anl_group_code = mag.method_analyte_group_code " & _
                      "inner join rt_analyte a " & _
                      "on mag.cas_rn = a.cas_rn " & _
                      "where s.facility_id = {0} and s.task_code = '{1}' " & _
                      "order by s.sys_sample_code"
                sql = String.Format(sql, Pkg.Connection.FacilityId, TaskCode.Replace("'", "''"))

                tbl = Efd.Tables("TestResults_v1")
                tbl.InitializeLoad()
                Pkg.Connection.Fill(Efd, tbl.TableName, New SafeSqlString(sql))
                tbl.FinalizeLoad()

        End Select

        Return (String.Format("{0}_{1}.{2}.{3}", TaskCode, FieldOrLab, Pkg.Connection.SelectedFacility.Code, Efd.Name))

    End Function

#End Region


    ''' <summary>
    ''' Writes the EDD SIZE value into whichever of SIZE or EQUIP_SIZE the target table has, trying
    ''' SIZE first. The returned value is the remark, or an empty string when it is null.
    ''' </summary>
    Public Function dt_equipment_size(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        If targetRow.Table.Columns.Contains("SIZE") Then
            targetRow("SIZE") = eddRow("SIZE")
        ElseIf targetRow.Table.Columns.Contains("EQUIP_SIZE") Then
            targetRow("EQUIP_SIZE") = eddRow("SIZE")
        End If

        If eddRow.IsNull("remark") Then Return String.Empty
        Return eddRow("remark")
    End Function

    ''' <summary>
    ''' result_numeric is set only when result_value parses as a Double under the current culture.
    ''' For example, 0.5 stores 0.5, while &lt;1 leaves result_numeric untouched; the text is
    ''' returned either way.
    ''' </summary>
    Public Function GetResultValue(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        Dim resultValue As String = eddRow("result_value").ToString()
        Dim numericValue As Double
        If Not resultValue = String.Empty AndAlso Double.TryParse(resultValue, numericValue) Then
            targetRow("result_numeric") = numericValue
        End If
        Return resultValue
    End Function

    Public Function Populate_lnapl_analyte_detail(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        ' With no CAS number, no analyte is added and an empty string is returned.
        If eddRow.IsNull("lnapl_cas_rn") Then Return String.Empty
        ' The new rt_analyte_detail row is filled by column position: the CAS number, three nulls,
        ' then R in the fifth column. It therefore depends on that table's column order.
        targetRow.Table.DataSet.Tables("rt_analyte_detail").Rows.Add(New Object() {eddRow("lnapl_cas_rn"), _
                                                                                  DBNull.Value, _
                                                                                  DBNull.Value, _
                                                                                  DBNull.Value, _
                                                                                  "R"})

        Return eddRow("lnapl_cas_rn")
    End Function

    Public Function Populate_dnapl_analyte_detail(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        ' Works the same way as the LNAPL case, but reads dnapl_cas_rn.
        If eddRow.IsNull("dnapl_cas_rn") Then Return String.Empty
        targetRow.Table.DataSet.Tables("rt_analyte_detail").Rows.Add(New Object() {eddRow("dnapl_cas_rn"), _
                                                                                  DBNull.Value, _
                                                                                  DBNull.Value, _
                                                                                  DBNull.Value, _
                                                                                  "R"})

        Return eddRow("dnapl_cas_rn")
    End Function

    ''' <summary>
    ''' True only when geologic_unit_code has a value.
    ''' </summary>
    Public Function PopulateStaticProp(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("geologic_unit_code")
    End Function

    Public Function HasTaskCode(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("task_code")
    End Function
    Public Function HasChainOfCustody(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("chain_of_custody")
    End Function
    Public Function HasSampleDeliveryGroup(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("sample_delivery_group")
    End Function

    Public Function HasLabSdg(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("lab_sdg")
    End Function

    ''' <summary>
    ''' Returns the analytic method for field results, read from st_config and kept in a Static
    ''' local of this handler instance. Every path that returns stores a non-empty value, so later
    ''' calls reuse it without querying and do not see later config changes.
    ''' </summary>
    Public Function GetAnalyticMethod(ByVal eddrow As DataRow) As String
        Static cache As String = String.Empty

        If cache.Length = 0 Then
            Dim sql As String
            ' The table check uses INFORMATION_SCHEMA for a SqlConnection and the user_tables
            ' catalog otherwise. A missing st_config table gives FIELD MEASURE.
            If Connection.GetType.Name = "SqlConnection" Then
                sql = "select table_name from INFORMATION_SCHEMA.TABLES where TABLE_NAME = 'st_config'"
            Else
                sql = "select table_name from user_tables where table_name='ST_CONFIG'"
            End If

            If Connection.ExecuteScalar(sql) Is Nothing Then
                cache = "FIELD MEASURE"
                Return cache
            End If

            ' The config key is the format's schema id in lower case, with quotes doubled. A
            ' missing or empty string_value falls back to FIELD MEASURE.
            sql = String.Format("select string_value from st_config where lower(config_section)='earthsoft.edp.formats' and lower(config_key)='{0}' and lower(object_type)='column' and lower(object_value)='analytic_method'", Efd.Schema.Id.Replace("'", "''").ToLower())
            Dim data As Object = Connection.ExecuteScalar(sql)

            If data IsNot Nothing AndAlso data.ToString.Length > 0 Then
                cache = data.ToString()
            Else
                cache = "FIELD MEASURE"
            End If

            Return cache
        Else
            Return cache
        End If

    End Function

End Class
