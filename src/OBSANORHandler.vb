' Validates a format's data tables as they are edited. It attaches ColumnChanged and RowChanged
' handlers to named tables and sends each changed column to check routines such as ERR18, ERR21,
' ERR08_09_10 or resultChecker.VerifyQualifiers. AddDataHandlers must run before any edits are
' checked, because it caches the table references, keeps the package connection and looks up the
' two sample-to-result relations. It also reads a configuration switch into disableERR18.
' Assigning Err disables several error codes each time, and ErrorMessage gives the text for each
' code, falling back to the base class.
Imports EarthSoft.Common.Data

Imports EarthSoft.EDP
Imports EarthSoft.EDP.Checks

Imports System.Text
Imports System.Collections.Generic
Imports System.Windows.Forms

Partial Public Class OBSANORHandler
    Inherits EddCustomHandler

    ''' <summary>
    ''' Stays Nothing when the package has no connection, since AddDataHandlers only assigns it when
    ''' one exists.
    ''' </summary>
    Dim Connection As EarthSoft.Common.Data.Connection = Nothing
    Dim Efd As EddFormatDefinition = Nothing
    ''' <summary>
    ''' These table references are filled by AddDataHandlers, and the column handlers use them, so
    ''' they must be set before any cell change is checked.
    ''' </summary>
    Dim DataProvider, LabSample, FieldResults, TestResults, TestResultsQC As Data.DataTable
    Dim Location, Well As Data.DataTable
    Dim FieldSample As EarthSoft.EDP.EddTable
    Dim WaterLevel, WellConstruction, Files As Data.DataTable

    ''' <summary>
    ''' Found by name in AddDataHandlers and passed to ERR08_09_10, so the date checks on results go
    ''' through the relation to their LabSample parent.
    ''' </summary>
    Dim Smp_Trs, Smp_TrsQc As EddRelation
    Private sampleRow As DataRow
    Private IsLoading As Boolean = False
    ''' <summary>
    ''' Built in the constructor with sys_sample_code as primary key, so each sample code appears at
    ''' most once and adding a second row with the same code raises a constraint error.
    ''' </summary>
    Private _dbSamples As New Data.DataTable
    Private _dbLocations As New Dictionary(Of String, Boolean)

    Private Const TEST_CRITERIA As String = "sys_sample_code = '{0}' AND lab_anl_method_name = '{1}' AND analysis_date = '{2}' AND total_or_dissolved = '{3}' AND test_type = '{5}'"

#Region "New Overrides"


    ''' <summary>
    ''' Set to True by AddDataHandlers when the configured setting, lowercased, is true, t, yes or
    ''' y; otherwise it stays False.
    ''' </summary>
    Private disableERR18 As Boolean = False

    ''' <summary>
    ''' Created with Me so it can work against this handler's tables; it is called when
    ''' interpreted_qualifiers changes in either results table.
    ''' </summary>
    Private resultChecker As Result

    ''' <summary>
    ''' Gives _dbSamples its schema before any other member uses it.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        _dbSamples.Columns.Add("sys_sample_code", GetType(String))
        _dbSamples.Columns.Add("sample_date", GetType(DateTime))
        _dbSamples.Columns.Add("sys_loc_code", GetType(String))

        ' The key makes _dbSamples.Rows.Find work on a sample code, for example Find("S-1")
        ' returns that sample's row or Nothing.
        _dbSamples.PrimaryKey = {_dbSamples.Columns("sys_sample_code")}

        resultChecker = New Result(Me)
    End Sub

#End Region 'New Overrides

#Region "ERR Overrides"

    ''' <summary>
    ''' Reading goes to the base class, but each assignment also resets the status of four codes on
    ''' the new collection.
    ''' </summary>
    Public Overrides Property Err() As EarthSoft.EDP.EddError
        Get
            Return MyBase.Err
        End Get
        Set(ByVal value As EarthSoft.EDP.EddError)
            ' The status is set after the field is assigned, so each new error collection starts
            ' with ERR13, ERR14, CustomErr50 and CustomErr51 disabled even though ErrorMessage
            ' still has text for them.
            _Err = value

            _Err.SetStatus(EddErrors.ERR13, EddError.ErrorStatus.Disabled)     'ERR13  "Result is outside the baseline range for this parameter."
            _Err.SetStatus(EddErrors.ERR14, EddError.ErrorStatus.Disabled)
            _Err.SetStatus(EddErrors.CustomErr50, EddError.ErrorStatus.Disabled)
            _Err.SetStatus(EddErrors.CustomErr51, EddError.ErrorStatus.Disabled)
        End Set
    End Property

    ''' <summary>
    ''' Returns the format's own text for the listed codes; any other code, for example ERR17, which
    ''' has no Case here, gets the base class message.
    ''' </summary>
    Public Overrides Function ErrorMessage(ByVal err As EddErrors) As String
        Dim msg As String
        Select Case err

            Case EddErrors.ERR01
                msg = "Reportable_result cannot be 'Yes' where organic_yn=Y and lab_qualifiers=B."

            Case EddErrors.ERR02
                msg = "Reportable_result cannot be 'Yes' where lab_qualifiers=E, G, P, or R."

            Case EddErrors.ERR03
                msg = "Measurement_date cannot precede calibration_date."

            Case EddErrors.ERR04
                msg = "Sample must have related test/result."

            Case EddErrors.ERR05
                msg = "Reporting_detection_limit cannot be null when detect_flag=N and result_type_code=TRG, TIC, or SC."

            Case EddErrors.ERR06
                msg = "Result_value is required where detect_flag='Y' and result_type_code='TRG' or 'TIC'"

            Case EddErrors.ERR07
                msg = "Cannot be less than the original concentration."

            Case EddErrors.ERR08
                msg = "Data_provider must exist in the DataProvider section, package, or database where company_type is not 'LAB'."

            Case EddErrors.ERR09
                msg = "Date cannot precede sample_date."

            Case EddErrors.ERR10
                msg = "Parent sample code is required for the associated sample type."

            Case EddErrors.ERR11
                msg = "If analysis_location = FL or LB, then lab_name_code, qc_level, lab_sample_id, lab_matrix_code and dilution_factor are required."

            Case EddErrors.ERR12
                msg = "Total decimal digits cannot exceed 10 decimal places."


            Case EddErrors.ERR13
                msg = "Warning: The result is outside the baseline range for this parameter."

            Case EddErrors.ERR14
                msg = "Warning: field should be populated."

            Case EddErrors.ERR15
                msg = "Result_value is required unless detect_flag='N', qualifier='<', and quantitation_limit is populated."

            Case EddErrors.ERR16
                msg = "Sys_loc_code must exist in the location section or database."

            Case EddErrors.ERR18
                msg = "External URL is invalid/inaccessible."

            Case EddErrors.CustomErr50
                msg = "Warning: Sys_sample_code should exist in the database if rt_sample_type.sample_class is not 'LQ' based on sample_type_code."

            Case EddErrors.CustomErr51
                msg = "Warning: Sample_date and sys_loc_code must be the same in the database if rt_sample_type.sample_class is not 'LQ'."

            ' Keeps the base messages for every code this format does not reword.
            Case Else
                msg = MyBase.ErrorMessage(err)

        End Select
        Return msg
    End Function


#End Region 'ERR Overrides

#Region "Mappings"
    ''' <summary>
    ''' Run once per format definition to bind all the handlers; the Efd parameter hides the field
    ''' of the same name, so Me.Efd is used to store it.
    ''' </summary>
    Public Overrides Sub AddDataHandlers(ByRef Efd As EddFormatDefinition)
        ' Add handlers for any data events to be customized

        If Not Efd.package.Connection Is Nothing Then
            ' Only cloned when the package has a connection, so Connection can remain Nothing for
            ' packages without one.
            Connection = Efd.package.Connection.Clone
        End If
        Me.Efd = Efd
        ' All table references in the ColumnChanged methods must be instantiated -- DataProvider = New DataTable will fail
        ' Access the table by name -- DataProvider = ds.Tables("DataProvider_v1") will fail in multi-tenancy setting
        DataProvider = Efd.Tables("DataProvider_v1")
        LabSample = Efd.Tables("LabSample_v1")
        FieldResults = Efd.Tables("FieldResults_v1")
        TestResults = Efd.Tables("TestResults_v1")
        TestResultsQC = Efd.Tables("TestResultsQC_v1")
        Location = Efd.Tables("Location_v1")
        ' CType raises an InvalidCastException if this table is not an EddTable, so FieldSample_v1
        ' must be created as one.
        FieldSample = CType(Efd.Tables("FieldSample_v1"), EddTable)
        Well = Efd.Tables("Well_v1")
        WaterLevel = Efd.Tables("WaterLevel_v1")
        Files = Efd.Tables("Files_v1")

        ' --------------------------- LabSample_v1 --------------------------
        ' (1 handler)
        '--------------------------------------------------------------------

        AddHandler LabSample.ColumnChanged, AddressOf CheckLabSample_v1

        ' --------------------------- FieldResults_v1 --------------------------
        ' (1 handler)
        '--------------------------------------------------------------------

        AddHandler FieldResults.ColumnChanged, AddressOf CheckFieldResults_v1

        ' --------------------------- TestResults_v1 ---------------------------
        ' (1 handler)
        '--------------------------------------------------------------------

        AddHandler TestResults.ColumnChanged, AddressOf CheckTestResults_v1

        ' --------------------------- TestResultsQC_v1 ---------------------------
        ' (1 handler)
        '--------------------------------------------------------------------

        AddHandler TestResultsQC.ColumnChanged, AddressOf CheckTestResultsQC_v1

        ' --------------------------- WaterLevel_v1 ---------------------------
        ' (1 handler)
        '--------------------------------------------------------------------

        AddHandler WaterLevel.ColumnChanged, AddressOf CheckWaterLevel_v1

        ' --------------------------- Files_v1 ---------------------------
        ' (1 handler)
        '--------------------------------------------------------------------

        AddHandler Files.ColumnChanged, AddressOf CheckFiles_v1

        ' --------------------------- Location_v1 ---------------------------
        ' (1 handler)
        '--------------------------------------------------------------------

        AddHandler Location.ColumnChanged, AddressOf CheckLocation_v1

        ' --------------------------- Well_v1 ---------------------------
        ' (1 handler)
        '--------------------------------------------------------------------
        AddHandler Well.ColumnChanged, AddressOf CheckWell_v1

        '--------------------------- FieldSample_v1 ---------------------------
        'Handlers for Sample ERR04, ERR19, & ERR21
        '----------------------------------------------------------------------

        AddHandler FieldSample.ColumnChanged, AddressOf CheckFieldSample_v1

        '--------------------------- Other sections ---------------------------

        AddHandler Efd.Tables("LocationParameter_v1").ColumnChanged, AddressOf CheckLocationParameter_v1
        ' These sections are looked up by name when the handler is bound and are not kept in
        ' fields.
        AddHandler Efd.Tables("WaterTable_v1").ColumnChanged, AddressOf CheckWaterTable_v1
        AddHandler Efd.Tables("DownholePoint_v1").ColumnChanged, AddressOf CheckDownholePoint_v1
        AddHandler Efd.Tables("DrillActivity_v1").ColumnChanged, AddressOf CheckDrillActivity_v1
        AddHandler Efd.Tables("Lithology_v1").ColumnChanged, AddressOf CheckLithology_v1
        AddHandler Efd.Tables("WellConstruction_v1").ColumnChanged, AddressOf CheckWellConstruction_v1
        AddHandler Efd.Tables("ExtractionInjectionWells_v1").ColumnChanged, AddressOf CheckExtractionInjectionWells_v1
        AddHandler Efd.Tables("Purge_v1").ColumnChanged, AddressOf CheckPurge_v1
        AddHandler Efd.Tables("BasicResults_v1").ColumnChanged, AddressOf CheckBasicResults_v1
        AddHandler Efd.Tables("GeoSample_v1").ColumnChanged, AddressOf CheckGeoSample_v1
        AddHandler Efd.Tables("Equipment_v1").ColumnChanged, AddressOf CheckEquipment_v1
        ' TestBatch uses RowChanged, so its check runs once per row change instead of once per
        ' edited cell.
        AddHandler Efd.Tables("TestBatch_v1").RowChanged, AddressOf CheckTestBatch_v1
        ' LabSample has both a column handler and a row handler, so ERR20 sees the whole row after
        ' each row change, while the other checks run per cell.
        AddHandler LabSample.RowChanged, AddressOf LabSample_RowChanged

        'While the selection can be in FieldSample_V1 as the selected table,  but we want to use TestResults_v1 as parent table to change the error level
        Smp_Trs = CType(TestResults, EddTable).ParentRelations("FK_TestResults_v1_LabSample_v1.required")
        ' The QC relation is kept separately so that TestResultsQC dates are checked against their
        ' parent sample through their own foreign key.
        Smp_TrsQc = CType(TestResultsQC, EddTable).ParentRelations("FK_TestResultsQC_v1_LabSample_v1.required")


        ' Without a connection the setting is not read and disableERR18 stays False.
        If Not Efd.package.Connection Is Nothing Then
            ' The value is lowercased first, so TRUE, Yes and Y match the same as true, yes and y.
            Dim setting As String = Config.getString("EQEDD.EQEDDHandler", "suppress.sys_loc_code.check", Nothing, Nothing, Efd.package.Connection).ToLower
            If setting = "true" OrElse setting = "t" OrElse setting = "yes" OrElse setting = "y" Then
                disableERR18 = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Sends each changed LabSample column to the checks that depend on it; a column not listed is
    ''' not checked here.
    ''' </summary>
    Private Sub CheckLabSample_v1(ByVal sender As Object, ByVal e As Data.DataColumnChangeEventArgs)
        ' Add event logic for the changing of any cell in a column
        ' Column names are lowercased first, so every Case label must be written in lower case or
        ' it will never match.
        Select Case e.Column.ColumnName.ToLower

            ' A change of sample type triggers both ERR18 and ERR21, because the type feeds both
            ' the database sample check and the parent sample check.
            Case "sample_type_code"
                ERR18(e)
                ERR21(e)

            ' Re-runs ERR21 when the parent code changes, so the pairing of type and parent is
            ' checked whichever of the two is edited last.
            Case "parent_sample_code"
                ERR21(e)

            Case "sample_date"
                ERR18(e)

            ' ERR19 is also run for the location code in FieldSample, FieldResults and WaterLevel.
            Case "sys_loc_code"
                ERR18(e)
                ERR19(e)

            Case "sys_sample_code"
                ERR18(e)

        End Select
    End Sub

    ''' <summary>
    ''' Row-level check: e.Row gives ERR20 every column of the changed row at once.
    ''' </summary>
    Private Sub LabSample_RowChanged(ByVal sender As Object, ByVal e As Data.DataRowChangeEventArgs)
        ERR20(e.Row)
    End Sub

    ''' <summary>
    ''' In FieldSample, sample_date and sys_loc_code go to ERR04, while the parent and type columns
    ''' go to ERR21.
    ''' </summary>
    Private Sub CheckFieldSample_v1(ByVal sender As Object, ByVal e As Data.DataColumnChangeEventArgs)
        ' Add event logic for the changing of any cell in a column
        Select Case e.Column.ColumnName.ToLower

            Case "parent_sample_code"
                ERR21(e)

            Case "sample_date"
                ERR04(e)

            Case "sample_type_code"
                ERR21(e)

            Case "sys_loc_code"
                ERR04(e)
                ERR19(e)

        End Select
    End Sub

    ''' <summary>
    ''' Only the location code is checked for field results.
    ''' </summary>
    Private Sub CheckFieldResults_v1(ByVal sender As Object, ByVal e As Data.DataColumnChangeEventArgs)
        ' Add event logic for the changing of any cell in a column
        Select Case e.Column.ColumnName.ToLower

            Case "sys_loc_code"
                ERR19(e)

        End Select
    End Sub

    ''' <summary>
    ''' Either water_level_depth or historical_reference_elev runs ERR03, so the check runs again
    ''' whichever value is edited.
    ''' </summary>
    Private Sub CheckWaterLevel_v1(ByVal sender As Object, ByVal e As Data.DataColumnChangeEventArgs)
        ' Add event logic for the changing of any cell in a column
        Select Case e.Column.ColumnName.ToLower

            Case "water_level_depth", "historical_reference_elev"
                ERR03(e)

            Case "sys_loc_code"
                ERR19(e)

        End Select
    End Sub

    ''' <summary>
    ''' Sends TestResults columns to their checks; the date columns pass Smp_Trs so ERR08_09_10 can
    ''' reach the parent sample.
    ''' </summary>
    Private Sub CheckTestResults_v1(ByVal sender As Object, ByVal e As Data.DataColumnChangeEventArgs)
        ' Add event logic for the changing of any cell in a column
        Select Case e.Column.ColumnName.ToLower
            Case "reportable_result" : ERR02(e)
            Case "lab_qualifiers" : ERR02(e)
            Case "interpreted_qualifiers"
                resultChecker.VerifyQualifiers(e)
            Case "organic_yn"
            Case "analysis_date"
                ' The column name is passed so one routine can handle analysis_date, prep_date and
                ' leachate_date.
                ERR08_09_10(e, e.Column.ColumnName, Smp_Trs)
            Case "prep_date"
                ERR08_09_10(e, e.Column.ColumnName, Smp_Trs)
            Case "leachate_date"
                ERR08_09_10(e, e.Column.ColumnName, Smp_Trs)


            ' ERR22 runs on result_value, detect_flag and result_type_code, so it is checked again
            ' whichever of those is changed last.
            Case "result_value"
                ERR22(e)
            Case "detect_flag"
                ERR22(e)
                ERR23(e)
            ' ERR23 runs on detect_flag, reporting_detection_limit and result_type_code, so it is
            ' checked again whichever of those changes.
            Case "reporting_detection_limit"
                ERR23(e)
            Case "result_type_code"
                ERR22(e)
                ERR23(e)
            ' A change to any one of these six columns runs ERR25, so the check covers the whole
            ' group whichever member is edited.
            Case "analysis_location", "lab_name_code", "qc_level", "lab_sample_id", "lab_matrix_code", "dilution_factor"
                ERR25(e)
        End Select

    End Sub

    ''' <summary>
    ''' Follows the same routing as CheckTestResults_v1, but the date checks use Smp_TrsQc so QC
    ''' results are compared with their own parent sample.
    ''' </summary>
    Private Sub CheckTestResultsQC_v1(ByVal sender As Object, ByVal e As Data.DataColumnChangeEventArgs)
        ' Add event logic for the changing of any cell in a column
        Select Case e.Column.ColumnName.ToLower
            Case "reportable_result" : ERR02(e)
            Case "lab_qualifiers" : ERR02(e)
            Case "interpreted_qualifiers"
                resultChecker.VerifyQualifiers(e)
            Case "organic_yn"
            Case "analysis_date"
                ' Uses the QC relation, not Smp_Trs, because this row belongs to TestResultsQC.
                ERR08_09_10(e, e.Column.ColumnName, Smp_TrsQc)
            Case "prep_date"
                ERR08_09_10(e, e.Column.ColumnName, Smp_TrsQc)
            Case "leachate_date"
                ERR08_09_10(e, e.Column.ColumnName, Smp_TrsQc)

            Case "result_value"
                ERR22(e)
            Case "detect_flag"
                ERR22(e)
                ERR23(e)
            Case "reporting_detection_limit"
                ERR23(e)
            Case "result_type_code"
                ERR22(e)
                ERR23(e)
            ' The same six columns as in TestResults run ERR25, so both results tables enforce
            ' that group check the same way.
            Case "analysis_location", "lab_name_code", "qc_level", "lab_sample_id", "lab_matrix_code", "dilution_factor"
                ERR25(e)
        End Select

    End Sub

#End Region 'Mappings


End Class
