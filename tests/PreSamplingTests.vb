''' <summary>The pre-sampling EDD of a task, from the planned samples in the database.</summary>
Public Class PreSamplingTests
    ''' <summary>
    ''' Fills the EDD of task T1; returns the name, then each row as "Section:" and the values of
    ''' those of the columns that its section has, split by ";".
    ''' </summary>
    Private Shared Function PreSample(ByVal fieldOrLab As String, ByVal ParamArray columns() As String) As String()
        Dim host = Open(True)
        Dim name As String = host.Handler.PopulatePreSamplingEdd(host.Format, host.Format.Package, "T1", fieldOrLab)
        Dim rows = host.Format.Tables.Cast(Of DataTable).SelectMany(
            Function(t) t.Rows.Cast(Of DataRow).Select(Function(r) t.TableName & ":" & String.Join(";", columns.Where(AddressOf t.Columns.Contains).Select(Function(c) r(c)))).OrderBy(Function(l) l))
        Return {name}.Concat(rows).ToArray()
    End Function

    <Fact>
    Public Sub FieldEdd()
        Assert.Equal({"T1_field.FAC1.OBSANOR", "Location_v1:W1;LL;310.5", "Well_v1:W1;310.5", "FieldSample_v1:P1-T1;P1;T1", "FieldSample_v1:W1-T1;W1;T1",
                      "FieldResults_v1:W1-T1;W1;PH;T1", "Task_v1:T1", "Lithology_v1:W1"},
                     PreSample("field", "sys_sample_code", "sys_loc_code", "cas_rn", "coord_type_code", "top_casing_elev", "task_code"))
    End Sub

    <Fact>
    Public Sub LabEdd()
        Assert.Equal({"T1_lab.FAC1.OBSANOR", "LabSample_v1:P1-T1;P1", "LabSample_v1:W1-T1;W1", "TestResults_v1:P1-T1;SW8260;LB;71-43-2;LABCO",
                      "TestResults_v1:W1-T1;FIELD;LB;PH;ACME", "TestResults_v1:W1-T1;SW8260;LB;71-43-2;LABCO"},
                     PreSample("lab", "sys_sample_code", "sys_loc_code", "lab_anl_method_name", "analysis_location", "cas_rn", "lab_name_code"))
    End Sub
End Class
