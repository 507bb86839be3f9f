Imports EarthSoft.EDP

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>EDD folders written from text and checked as the example's check command checks them.</summary>
Friend Module Edd
    ''' <summary>A new handler wired as the host wires it, with the database of the settings or none.</summary>
    Friend Function Open(ByVal connected As Boolean) As Host
        Return New Host(If(connected, Host.Connect(), Nothing))
    End Function

    ''' <summary>
    ''' Writes each section ("Section|header|row|...", fields split by ";") to a new folder, loads it
    ''' and returns the error lines, fields split by ";".
    ''' </summary>
    Friend Function Check(ByVal host As Host, ByVal ParamArray sections() As String) As String()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        For Each section As String In sections
            Dim lines() As String = section.Replace(";", vbTab).Split("|"c)
            File.WriteAllLines(Path.Combine(folder, lines(0) & ".txt"), lines.Skip(1))
        Next
        host.Format.LoadFolder(folder)
        Return host.Errors().Select(Function(l) l.Replace(vbTab, ";")).ToArray()
    End Function

    Friend Function Message(ByVal code As EddErrors) As String
        Return New OBSANORHandler().ErrorMessage(code)
    End Function
End Module
