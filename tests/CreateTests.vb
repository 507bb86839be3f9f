Imports EarthSoft.EDP

''' <summary>The create step: the handler's public functions called by name, as the example's call command calls them.</summary>
Public Class CreateTests
    ''' <summary>
    ''' Calls the section's function by name through host.CallFunction, into the table when one is
    ''' given, and turns each result into its string in the order the results come back, so the
    ''' asserts can compare plain string arrays.
    ''' </summary>
    Private Shared Function Results(ByVal host As Host, ByVal section As String, ByVal name As String, Optional ByVal table As String = Nothing) As String()
        Return host.CallFunction(section, name, table).Select(Function(r) r.Result.ToString()).ToArray()
    End Function

    <Fact>
    Public Sub TestIdFromSampleMethodDateFractionAndType()
        Dim host = Open(True)
        ' The first two rows match on sample, method, analysis date, fraction and test type, the
        ' third differs only in fraction (D), and the fourth only in sample (S7).
        Check(host, "TestResults_v1|sys_sample_code;lab_anl_method_name;analysis_date;total_or_dissolved;test_type" &
                    "|S1;SW8260;2026-01-03 08:00;T;INITIAL|S1;SW8260;2026-01-03 08:00;T;INITIAL|S1;SW8260;2026-01-03 08:00;D;INITIAL|S7;SW8260;2026-01-03 08:00;T;INITIAL")
        ' The two matching rows both give id 10, while the D row and the S7 row each give -1.
        Assert.Equal({"10", "10", "-1", "-1"}, Results(host, "TestResults_v1", "GetTestID", "dt_result"))
    End Sub

    <Theory, InlineData("FIELD METER", "11"), InlineData(Nothing, "12")>
    Public Sub FieldResultMethodFromSettingOrFallback(ByVal method As String, ByVal testId As String)
        Dim connection = Host.Connect()
        ' A Nothing method is stored as an empty value, so the second case has the row present but
        ' blank; the test expects id 12 then, against 11 when the setting is FIELD METER.
        connection.ExecuteScalar("insert into st_config values ('EarthSoft.EDP.Formats', 'OBSANOR', 'column', 'analytic_method', @p0)", If(method, ""))
        Try
            Dim host = Open(True)
            Check(host, "FieldResults_v1|sys_sample_code;result_date|S1;2026-01-03 09:00")
            Assert.Equal({testId}, Results(host, "FieldResults_v1", "GetTestID", "dt_result"))
        Finally
            ' Every st_config row is removed even when an assert fails, so the setting cannot
            ' reach other tests; Edd.vb turns off test parallelization, which keeps tests from
            ' seeing it while it is in place.
            connection.ExecuteScalar("delete from st_config")
        End Try
    End Sub

    <Fact>
    Public Sub ConditionsTrueAndFalse()
        Dim host = Open(True)
        ' In each section the first row fills the fields its conditions read and the second leaves
        ' them empty, so each condition should give True for the first row and False for the
        ' second.
        Check(host, "Location_v1|sys_loc_code;coord_type_code;coord_identifier;x_coord;subcontractor_name_code;subfacility_code|L1;LL;1;5;ACME;SUB|L2;LL;1;;;",
              "Well_v1|sys_loc_code;datum_start_date;top_casing_elev;construct_contractor|W1;2026-01-01;10;BUILDER|W2;;;",
              "WellConstruction_v1|sys_loc_code;depth_to_top_of_screen|W1;5|W2;",
              "GeoSample_v1|sys_loc_code;geo_sample_code;geologic_unit_code|L1;G1;SAND|L1;;",
              "LabSample_v1|sys_sample_code;task_code;chain_of_custody;sample_delivery_group|S1;T1;COC;SDG|S2;;;",
              "TestResults_v1|sys_sample_code;lab_name_code;lab_sdg|S1;LABCO;SDG|S1;;")
        For Each condition As String In {"Location_v1 Populate_dt_coordinate", "Location_v1 HasSubfacilityCode", "Location_v1 Populate_rt_company",
                                         "Well_v1 Populate_dt_measure_datum", "Well_v1 Populate_dt_well", "Well_v1 Populate_construct_contractor",
                                         "WellConstruction_v1 Populate_dt_well_segment", "GeoSample_v1 Populate_dt_static_props", "GeoSample_v1 Populate_dt_atterberg",
                                         "GeoSample_v1 PopulateStaticProp", "LabSample_v1 HasTaskCode", "LabSample_v1 HasChainOfCustody",
                                         "LabSample_v1 HasSampleDeliveryGroup", "TestResults_v1 Populate_lab_name_code", "TestResults_v1 HasLabSdg"}
            ' Each entry is "Section Function", split into section name f(0) and function name
            ' f(1).
            Dim f() As String = condition.Split(" "c)
            ' The function name is kept on both sides so that a failing assert shows which
            ' condition broke; no table is passed here.
            Assert.Equal(f(1) & " True False", f(1) & " " & String.Join(" ", Results(host, f(0), f(1))))
        Next
    End Sub

    <Fact>
    Public Sub ValueMappings()
        Dim host = Open(True)
        Check(host, "GeoSample_v1|sys_loc_code;geo_sample_code;liquid_limit|L1;S1;42|L1;S1;",
              "Equipment_v1|sys_loc_code;SIZE;remark|L1;2 in;spare|L1;4 in;",
              "TestResults_v1|sys_sample_code;result_value|S1;12.5|S1;ND",
              "WaterLevel_v1|sys_loc_code;lnapl_cas_rn|L1;8006-61-9|L1;")
        ' Both rows share L1 and S1, and each target gets sample_id 1, while the result is 42 for
        ' the first row and empty for the second.
        Dim atterberg = host.CallFunction("GeoSample_v1", "GetLiquidLimit", "dt_atterberg")
        Assert.Equal({"42|1", "|1"}, atterberg.Select(Function(r) r.Result.ToString() & "|" & r.Target("sample_id").ToString()))
        ' A target table with only sys_sample_code shows that the same call writes the geo sample
        ' code (S1) into that column when there is no sample_id.
        Dim bySampleCode As New DataTable()
        bySampleCode.Columns.Add("sys_sample_code")
        Dim target As DataRow = bySampleCode.NewRow()
        host.Handler.GetLiquidLimit(host.Format.Tables("GeoSample_v1").Rows(0), target)
        Assert.Equal("S1", target("sys_sample_code"))

        ' The result is the remark ("spare", then empty), and the SIZE value is written to
        ' equip_size.
        Dim equipment = host.CallFunction("Equipment_v1", "dt_equipment_size", "dt_equipment")
        Assert.Equal({"spare|2 in", "|4 in"}, equipment.Select(Function(r) r.Result.ToString() & "|" & r.Target("equip_size").ToString()))
        ' With a target column named SIZE instead of equip_size, the direct call writes "2 in"
        ' there.
        Dim bySize As New DataTable()
        bySize.Columns.Add("SIZE")
        target = bySize.NewRow()
        host.Handler.dt_equipment_size(host.Format.Tables("Equipment_v1").Rows(0), target)
        Assert.Equal("2 in", target("SIZE"))

        Dim values = host.CallFunction("TestResults_v1", "GetResultValue", "dt_result")
        ' A numeric value (12.5) is also copied into result_numeric; "ND" comes back as the result
        ' but leaves result_numeric empty.
        Assert.Equal({"12.5|12.5", "ND|"}, values.Select(Function(r) r.Result.ToString() & "|" & r.Target("result_numeric").ToString()))

        Dim lnapl = host.CallFunction("WaterLevel_v1", "Populate_lnapl_analyte_detail", "dt_result")
        Assert.Equal({"8006-61-9", ""}, lnapl.Select(Function(r) r.Result))
        ' Only one rt_analyte_detail row exists in the target's data set although two rows were
        ' called: the row with an empty CAS number adds none, and the added row holds the number,
        ' three empty values and "R".
        Assert.Equal({"8006-61-9", "", "", "", "R"}, lnapl(0).Target.Table.DataSet.Tables("rt_analyte_detail").Rows.Cast(Of DataRow).Single().ItemArray.Select(Function(v) v.ToString()))
    End Sub
End Class
