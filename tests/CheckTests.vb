Imports System.Net
Imports EarthSoft.EDP

''' <summary>The checks that run while an EDD is loaded, through the example's check path.</summary>
Public Class CheckTests
    ''' <summary>
    ''' The expected error lines have the form section;row;column;message, with rows counted from 1
    ''' and "*" in place of the column for a row error, as the assertions below show. This holds the
    ''' message text the handler gives for ERR01.
    ''' </summary>
    Private ReadOnly ERR01 As String = Message(EddErrors.ERR01)
    ''' <summary>
    ''' For this code the compared message is the code's own name.
    ''' </summary>
    Private Const Datum As String = "DatumStartDateDependency"

    ''' <summary>
    ''' With "Yes" the sample row gives no error at all, and with "no" it gives at least one, so the
    ''' setting's value decides the check.
    ''' </summary>
    <Theory, InlineData("Yes", False), InlineData("no", True)>
    Public Sub SettingSuppressesTheSampleCheck(ByVal value As String, ByVal flagged As Boolean)
        Dim connection = Host.Connect()
        connection.ExecuteScalar("insert into st_config (config_section, config_key, string_value) values ('EQEDD.EQEDDHandler', 'suppress.sys_loc_code.check', @p0)", value)
        Try
            Assert.Equal(flagged, Check(Open(True), "LabSample_v1|sys_sample_code;sample_type_code;sample_date|S9;N;2026-01-02").Any())
        Finally
            ' This empties the whole st_config table, not just the row inserted above, so no
            ' setting is left for the other tests.
            connection.ExecuteScalar("delete from st_config")
        End Try
    End Sub

    <Fact>
    Public Sub LocationAndWellFieldsGoTogether()
        ' Trace: L1 has only x_coord, so coord_type_code, coord_identifier and y_coord are
        ' flagged. L2 has surf_elev, horz_accuracy_unit and total_depth without their partners, so
        ' elev_unit, horz_accuracy_value and depth_unit are flagged. L3 and well L1 have a datum
        ' value or unit with no datum_start_date. L4 and well L4 are complete.
        Dim errors = Check(Open(False),
            "Location_v1|sys_loc_code;coord_type_code;coord_identifier;x_coord;y_coord;surf_elev;elev_unit;horz_accuracy_unit;total_depth;depth_unit;datum_value;datum_start_date" &
            "|L1;;;5;;;;;;;;|L2;LL;1;;;5;;ft;3;;;|L3;;;;;;;;;;1;|L4;LL;1;5;6;5;ft;;3;ft;1;2026-01-01",
            "Well_v1|sys_loc_code;datum_unit;datum_start_date|L1;ft;|L4;ft;2026-01-01")
        Assert.Equal({"Location_v1;1;coord_type_code;" & ERR01, "Location_v1;1;coord_identifier;" & ERR01, "Location_v1;1;y_coord;" & ERR01,
                      "Location_v1;2;elev_unit;" & ERR01, "Location_v1;2;horz_accuracy_value;" & ERR01, "Location_v1;2;depth_unit;" & ERR01,
                      "Location_v1;3;datum_start_date;" & Datum, "Well_v1;1;datum_start_date;" & Datum}, errors)
    End Sub

    <Fact>
    Public Sub DataProviderFromSectionPackageOrDatabase()
        Dim host = Open(True)
        Dim companies As DataTable = host.Format.Package.Tables("rt_company")
        ' ACME leaves the package here, yet its row L3 passes below, while the Open(False) check
        ' at the end flags ACME. L2's PKGCO passes only through this added package row, L1's DP1
        ' through the DataProvider section, and the blank L6 is not checked.
        companies.Rows.Find("ACME").Delete()
        companies.Rows.Add("PKGCO", "CONSULTANT")
        Dim errors = Check(host, "DataProvider_v1|data_provider|DP1", "Location_v1|sys_loc_code;data_provider|L1;DP1|L2;PKGCO|L3;ACME|L4;LABCO|L5;NOBODY|L6;")
        ' The handler's message for ERR07, compared as it stands.
        Dim ERR07 As String = "Cannot be less than the original concentration."
        Assert.Equal({"Location_v1;4;data_provider;" & ERR07, "Location_v1;5;data_provider;" & ERR07}, errors)
        Assert.Equal({"Location_v1;1;data_provider;" & ERR07}, Check(Open(False), "Location_v1|sys_loc_code;data_provider|L1;ACME"))
    End Sub

    <Fact>
    Public Sub LocationMustExistInTheFileOrTheDatabase()
        ' Sixteen sections, each given L1 (in the Location section), DBLOC and NOWHERE. Only the
        ' third row of each is expected to give ERR19.
        Dim sections = {"Well_v1", "WellConstruction_v1", "FieldSample_v1", "LabSample_v1", "FieldResults_v1", "WaterLevel_v1", "GeoSample_v1",
                        "Equipment_v1", "LocationParameter_v1", "WaterTable_v1", "DownholePoint_v1", "DrillActivity_v1", "Lithology_v1",
                        "ExtractionInjectionWells_v1", "Purge_v1", "BasicResults_v1"}
        Dim errors = Check(Open(True), sections.Select(Function(s) s & "|sys_loc_code|L1|DBLOC|NOWHERE").Concat({"Location_v1|sys_loc_code|L1"}).ToArray())
        ' Both sides are sorted, so the order in which sections report does not matter.
        Assert.Equal(sections.Select(Function(s) s & ";3;sys_loc_code;ERR19").OrderBy(Function(l) l), errors.OrderBy(Function(l) l))
    End Sub

    <Fact>
    Public Sub LabSampleAgainstTheDatabase()
        ' Trace for S1: row 2 differs from row 1 in day (01-03 against 01-02 08:00), and row 3 in
        ' location (L2 against L1). The lowercase l1 and the missing time are not flagged. Of the
        ' S9 rows, only the one with type N is flagged.
        Dim errors = Check(Open(True), "Location_v1|sys_loc_code|L1|L2",
            "LabSample_v1|sys_sample_code;sample_type_code;sample_date;sys_loc_code|S1;N;2026-01-02 08:00;L1|S1;N;2026-01-03;l1|S1;N;2026-01-02;L2" &
            "|S9;N;2026-01-02;L1|S9;LB;2026-01-02;L1|S9;ZZ;2026-01-02;L1")
        Assert.Equal({"LabSample_v1;2;sample_date;ERR18_Mismatch", "LabSample_v1;3;sys_loc_code;ERR18_Mismatch",
                      "LabSample_v1;4;sys_sample_code;" & Message(EddErrors.ERR18)}, errors)
    End Sub

    <Fact>
    Public Sub ParentSampleRequiredAndFieldSampleCodeGenerated()
        Dim host = Open(True)
        Dim errors = Check(host, "Location_v1|sys_loc_code|L1",
            "LabSample_v1|sys_sample_code;sample_type_code;parent_sample_code|;FD;|;FD;P1",
            "FieldSample_v1|sys_sample_code;sample_type_code;parent_sample_code;sample_date;sys_loc_code|;FD;;2026-01-02 15:30:40;L1|F2;N;;2026-01-02;L1")
        ' Only the FD rows without a parent_sample_code are flagged. The blank field sample code
        ' is then built from sys_loc_code and sample_date to the minute, with the seconds 40
        ' dropped.
        Assert.Equal({"FieldSample_v1;1;parent_sample_code;ParentSampleRequired", "LabSample_v1;1;parent_sample_code;ParentSampleRequired"}, errors)
        Assert.Equal({"L1_202601021530", "F2"}, host.Format.Tables("FieldSample_v1").Rows.Cast(Of DataRow).Select(Function(r) r("sys_sample_code")))
    End Sub

    <Theory, InlineData("TestResults_v1"), InlineData("TestResultsQC_v1")>
    Public Sub TestResultChecks(ByVal section As String)
        ' The same rows run as either results section. Row 1 has analysis and leachate dates
        ' before S1's 2026-01-02 10:00 (prep_date is after it), the qualifier X, and a lowercase
        ' "yes" with E. In row 2, LB with a lab_name_code leaves four lab fields missing, and
        ' detect_flag Y with TRG is flagged. Row 3 (N, SC, no limit) is flagged, and row 4 (TIC,
        ' 0.5) is not. S2 has no results row, so it gets the row error.
        Dim errors = Check(Open(True), "LabSample_v1|sys_sample_code;sample_date|S1;2026-01-02 10:00|S2;2026-01-02",
            section & "|sys_sample_code;analysis_date;prep_date;leachate_date;lab_qualifiers;reportable_result;interpreted_qualifiers;detect_flag;result_type_code;" &
            "reporting_detection_limit;analysis_location;lab_name_code;qc_level;lab_sample_id;lab_matrix_code;dilution_factor" &
            "|S1;2026-01-01;2026-01-03;2026-01-01;E;yes;J,X;;;;;;;;;|S1;2026-01-02 10:00;;;EG;Yes;J, U;Y;TRG;;LB;LABCO;;;;" &
            "|S1;;;;;;;N;SC;;FL;LABCO;2;L1;WG;1|S1;;;;;;;N;TIC;0.5;;;;;;")
        Dim date09 As String = ";Date cannot precede sample_date."
        Dim labField As String = ";" & Message(EddErrors.WhenAnalysisLocFIELDOrLABRequiredFields)
        Assert.Equal({"LabSample_v1;2;*;Sample must have related test/result.",
                      section & ";1;analysis_date" & date09, section & ";1;leachate_date" & date09, section & ";1;interpreted_qualifiers;InvalidQualifier",
                      section & ";1;reportable_result;Reportable_result cannot be 'Yes' where lab_qualifiers=E, G, P, or R.",
                      section & ";2;lab_matrix_code" & labField, section & ";2;qc_level" & labField, section & ";2;lab_sample_id" & labField,
                      section & ";2;dilution_factor" & labField, section & ";2;detect_flag;ConditionallyRequired",
                      section & ";3;reporting_detection_limit;InvalidReportingLimit"}, errors)
    End Sub

    <Fact>
    Public Sub WaterLevelElevationComputed()
        Dim host = Open(False)
        ' Trace: 100.123456789 − 0.5 = 99.623456789, which is stored to eight decimals. The second
        ' row's reference is not numeric, so its given 5 comes out empty.
        Check(host, "WaterLevel_v1|sys_loc_code;historical_reference_elev;water_level_depth;water_level_elev|L1;100.123456789;0.5;|L1;abc;1;5")
        Assert.Equal({"99.62345679", ""}, host.Format.Tables("WaterLevel_v1").Rows.Cast(Of DataRow).Select(Function(r) r("water_level_elev")))
    End Sub

    <Fact>
    Public Sub TestBatchMatchesATestResult()
        Const header As String = "|sys_sample_code;lab_anl_method_name;analysis_date;total_or_dissolved;column_number;test_type"
        ' Batch row 1 matches TestResults despite its column_number 7, and row 2 matches
        ' TestResultsQC. Only the RERUN row matches neither section and gets ERR20.
        Dim errors = Check(Open(False), "TestResults_v1" & header & "|S1;M1;2026-01-02;T;;INITIAL", "TestResultsQC_v1" & header & "|S1;M2;2026-01-02;T;;INITIAL",
                           "TestBatch_v1" & header & "|S1;M1;2026-01-02;T;7;INITIAL|S1;M2;2026-01-02;T;;INITIAL|S1;M1;2026-01-02;T;;RERUN")
        Assert.Equal({"TestBatch_v1;3;*;ERR20"}, errors)
    End Sub

    <Fact>
    Public Sub ExternalUrlMustAnswer()
        Dim port As Integer
        ' Binding to port 0 lets the system pick a free port, which is released at once for the
        ' HttpListener to use.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim url As String = "http://127.0.0.1:" & port
        Dim errors() As String
        Using server As New HttpListener()
            server.Prefixes.Add(url & "/")
            server.Start()
            Dim serving = Task.Run(Sub()
                                       Try
                                           Do
                                               Dim context = server.GetContext()
                                               ' Only /ok answers 200, and every other path answers
                                               ' 404.
                                               context.Response.StatusCode = If(context.Request.Url.AbsolutePath = "/ok", 200, 404)
                                               context.Response.Close()
                                           Loop
                                       Catch ex As Exception
                                       End Try
                                   End Sub)
            ' Rows b (404) and d (not a URL) are expected to fail. Row c, whose URL has a prefix
            ' before the scheme, is not.
            errors = Check(Open(False), "Files_v1|file_name;external_url|a;" & url & "/ok|b;" & url & "/missing|c;proxy." & url & "/ok|d;not a url")
        End Using
        Dim invalid As String = ";external_url;" & Message(EddErrors.InvalidExternalUrl)
        Assert.Equal({"Files_v1;2" & invalid, "Files_v1;4" & invalid}, errors)
    End Sub

    <Fact>
    Public Sub ErrSwitchesOffTheFourCodes()
        ' ERR13 is set Enabled here, yet after assignment the handler reports exactly ERR13,
        ' ERR14, CustomErr50 and CustomErr51 as Disabled, in enum order, so assigning Err disables
        ' these four whatever they held.
        Dim settings As New EddError()
        settings.SetStatus(EddErrors.ERR13, EddError.ErrorStatus.Enabled)
        Dim handler As New OBSANORHandler With {.Err = settings}
        Assert.Equal({EddErrors.ERR13, EddErrors.ERR14, EddErrors.CustomErr50, EddErrors.CustomErr51},
                     [Enum].GetValues(GetType(EddErrors)).Cast(Of EddErrors).Where(Function(c) handler.Err.GetStatus(c) = EddError.ErrorStatus.Disabled).ToArray())
    End Sub
End Class
