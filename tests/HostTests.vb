Imports EarthSoft.EDP

Public Class HostTests
    ''' <summary>Wires a new handler to the format as the host does and loads the sections into it.</summary>
    Friend Shared Function Load(ByVal ParamArray sections() As String) As EddFormatDefinition
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        For Each section As String In sections
            Dim lines() As String = section.Split("|"c)
            File.WriteAllLines(Path.Combine(folder, lines(0) & ".txt"), lines.Skip(1))
        Next
        Dim format As New EddFormatDefinition("OBSANOR.xsd", New EddPackage(Nothing))
        Dim handler As New OBSANORHandler With {.Err = New EddError()}
        handler.AddDataHandlers(format)
        format.LoadFolder(folder)
        Return format
    End Function

    <Fact>
    Public Sub XWithoutYIsFlaggedOnY()
        Dim format = Load("Location_v1|sys_loc_code" & vbTab & "x_coord|L1" & vbTab & "5")
        Dim row As DataRow = format.Tables("Location_v1").Rows(0)
        Assert.Equal(New OBSANORHandler().ErrorMessage(EddErrors.ERR01), row.GetColumnError("y_coord"))
    End Sub
End Class
