Imports EarthSoft.EDP

''' <summary>The grid: an edit refreshes the cells that depend on it, and the file fields are filled from a file.</summary>
Public Class GridTests
    ''' <summary>section|header|values|edited column|value|dependent column|its shown text|its shown error code</summary>
    Public Shared Function Edits() As IEnumerable(Of Object())
        ' Each case starts with "|" so that the section name can be prefixed at the next step; for
        ' example, setting detect_flag to N leaves reporting_detection_limit blank and shows the
        ' InvalidReportingLimit message.
        Dim results = {"|sys_sample_code;result_type_code;detect_flag|S1;TRG;Y|detect_flag|N|reporting_detection_limit||InvalidReportingLimit",
                       "|sys_sample_code;reportable_result|S1;Yes|lab_qualifiers|E|reportable_result|Yes|ERR02",
                       "|sys_sample_code;detect_flag;result_type_code|S1;Y;SC|result_type_code|TRG|detect_flag|Y|ConditionallyRequired",
                       "|sys_sample_code|S1|analysis_location|LB|dilution_factor||WhenAnalysisLocFIELDOrLABRequiredFields"}
        ' The result cases run once for TestResults_v1 and once for TestResultsQC_v1. An empty
        ' last field means no error is expected, and the water level case expects 100.5 − 12.25 =
        ' 88.25. MemberData needs each case wrapped in a one-element Object array.
        Return results.SelectMany(Function(r) {"TestResults_v1" & r, "TestResultsQC_v1" & r}).Concat({
            "Location_v1|sys_loc_code|L1|datum_value|1|datum_start_date||DatumStartDateDependency",
            "Location_v1|sys_loc_code|L1|elev_accuracy_value|1|elev_accuracy_unit||ERR01",
            "Location_v1|sys_loc_code|L1|horz_accuracy_unit|ft|horz_accuracy_value||ERR01",
            "Location_v1|sys_loc_code|L1|rank|1|coord_identifier||ERR01",
            "Location_v1|sys_loc_code|L1|surf_elev|5|elev_unit||ERR01",
            "Location_v1|sys_loc_code|L1|total_depth|5|depth_unit||ERR01",
            "Location_v1|sys_loc_code|L1|x_coord|5|y_coord||ERR01",
            "FieldSample_v1|sys_sample_code;sys_loc_code|F1;L1|sample_type_code|FD|parent_sample_code||ParentSampleRequired",
            "FieldSample_v1|sys_loc_code|L1|sample_date|2026-01-02 15:30|sys_sample_code|L1_202601021530|",
            "LabSample_v1|sys_sample_code;sample_date|S9;2026-01-02|sample_type_code|N|sys_sample_code|S9|ERR18",
            "LabSample_v1|sys_sample_code;sample_type_code;sample_date|S9;N;2026-01-05|sys_sample_code|S1|sample_date|2026-01-05|ERR18_Mismatch",
            "WaterLevel_v1|historical_reference_elev|100.5|water_level_depth|12.25|water_level_elev|88.25|",
            "Well_v1|sys_loc_code|W1|datum_unit|ft|datum_start_date||DatumStartDateDependency"}).Select(Function(edit) New Object() {edit})
    End Function

    <Theory, MemberData(NameOf(Edits))>
    Public Sub EditRefreshesTheDependentCell(ByVal edit As String)
        ' f(0) to f(2) build a one-row EDD, f(3) and f(4) are the edit, and f(5) to f(7) are the
        ' checked cell and what it should show.
        Dim f() As String = edit.Split("|"c)
        Dim host = Open(True)
        Check(host, f(0) & "|" & f(1) & "|" & f(2))
        Dim cell As GridCell = host.Edit(f(0), 1, f(3), f(4)).Cells(f(5))
        ' The expected error text is the handler's message for the named EddErrors code, and no
        ' code means empty text; Enum.Parse throws on an unknown name, so a mistyped code fails
        ' the case.
        Assert.Equal(f(6) & "|" & If(f(7).Length = 0, "", Message(CType([Enum].Parse(GetType(EddErrors), f(7)), EddErrors))), cell.Text & "|" & cell.ErrorText)
    End Sub

    <Fact>
    Public Sub FileFieldsFromTheFile()
        Dim host = Open(True)
        Check(host, "Files_v1|file_name;file_type;file_date;content|a;x;y;z|b;x;y;z|c;x;y;z")
        Dim grid As New Grid(host.Format.Tables("Files_v1"), host.Handler)
        ' Only the .PDF and .zzz files are written, so the third path (.pdf) names no file on
        ' disk.
        Dim files = {".PDF", ".zzz", ".pdf"}.Select(Function(extension) Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & extension)).ToArray()
        File.WriteAllText(files(0), "")
        File.WriteAllText(files(1), "")
        For i As Integer = 0 To 2
            host.Handler.PopulatedFileFields(New GridCellEventArgs(grid.Rows(i).Cells("file_name")), files(i))
        Next
        Dim fields = Function(i As Integer) {"file_type", "file_date", "content"}.Select(Function(c) grid.Rows(i).Cells(c).Value.ToString())
        ' The expected content is the Base64 of the UTF-16 bytes of "edp.file::" followed by the
        ' full path.
        Dim content = Function(i As Integer) Convert.ToBase64String(Text.Encoding.Unicode.GetBytes("edp.file::" & files(i)))
        ' The type is the lower-cased extension, so ".PDF" gives ".pdf", and the date is the
        ' file's creation time as a string.
        Assert.Equal({".pdf", File.GetCreationTime(files(0)).ToString(), content(0)}, fields(0))
        Assert.Equal({".zzz", File.GetCreationTime(files(1)).ToString(), content(1)}, fields(1))
        ' For the path with no file, all three fields stay empty.
        Assert.Equal({"", "", ""}, fields(2))
    End Sub
End Class
