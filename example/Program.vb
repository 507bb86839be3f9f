' The start: a console program that does the host's part for the handler, and no more.
Imports EarthSoft.Common.Data
Imports EarthSoft.EDP

''' <summary>The format and package opened as the host opens them, with a new handler wired to them.</summary>
Public Class Host
    Public ReadOnly Format As EddFormatDefinition
    Public ReadOnly Handler As New OBSANORHandler With {.Err = New EddError()}

    Public Sub New(ByVal connection As Connection)
        Format = New EddFormatDefinition(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OBSANOR.xsd"), New EddPackage(connection))
        Handler.AddDataHandlers(Format)
    End Sub

    ''' <summary>The connection of the settings; Nothing where OBSANOR_CONNECTION is set empty.</summary>
    Public Shared Function Connect() As Connection
        Dim settings As String = If(Environment.GetEnvironmentVariable("OBSANOR_CONNECTION"), "Host=localhost;Username=obsanor;Password=obsanor;Database=obsanor")
        If settings.Length = 0 Then Return Nothing
        Return New Connection(settings, CInt(If(Environment.GetEnvironmentVariable("OBSANOR_FACILITY_ID"), "1")))
    End Function

    ''' <summary>Shows the section in the grid, edits a cell of the row (from 1; an empty value is null) and returns the row.</summary>
    Public Function Edit(ByVal section As String, ByVal row As Integer, ByVal column As String, ByVal value As String) As GridRow
        Dim grid As New Grid(Format.Tables(section), Handler)
        grid.Edit(grid.Rows(row - 1).Cells(column), If(value.Length = 0, DBNull.Value, CObj(value)))
        Return grid.Rows(row - 1)
    End Function

    ''' <summary>
    ''' The create step: calls the handler's function by name on each data row of the section, with a
    ''' new row of the table (where the function takes two) in a target dataset that also holds the
    ''' facility's dt_sample and dt_test and the rt_analyte_detail of the database.
    ''' </summary>
    Public Function CallFunction(ByVal section As String, ByVal name As String, ByVal table As String) As List(Of (Result As Object, Target As DataRow))
        Dim connection As Connection = Format.Package.Connection
        Dim target As New DataSet
        connection.Fill(target, "dt_sample", New SafeSqlString("select * from dt_sample where facility_id = @p0"), connection.FacilityId)
        connection.Fill(target, "dt_test", New SafeSqlString("select * from dt_test where facility_id = @p0"), connection.FacilityId)
        connection.Fill(target, "rt_analyte_detail", New SafeSqlString("select * from rt_analyte_detail"))
        If table IsNot Nothing AndAlso Not target.Tables.Contains(table) Then connection.Fill(target, table, New SafeSqlString("select * from " & table & " limit 0"))
        Dim method As Reflection.MethodInfo = Handler.GetType().GetMethod(name)
        Dim results As New List(Of (Result As Object, Target As DataRow))
        For Each row As DataRow In Format.Tables(section).Rows
            If Format.IsCommentRow(row) Then Continue For
            Dim targetRow As DataRow = If(method.GetParameters().Length = 2, target.Tables(table).NewRow(), Nothing)
            results.Add((method.Invoke(Handler, If(targetRow Is Nothing, New Object() {row}, New Object() {row, targetRow})), targetRow))
        Next
        Return results
    End Function

    ''' <summary>A line for each error of each cell and row: section, row number, column (* for the row), message.</summary>
    Public Function Errors() As List(Of String)
        Dim lines As New List(Of String)
        For Each table As DataTable In Format.Tables
            For Each row As DataRow In table.Rows
                Dim cells = table.Columns.Cast(Of DataColumn).Select(Function(c) (Column:=c.ColumnName, Text:=row.GetColumnError(c))).Append((Column:="*", Text:=row.RowError))
                For Each cell In cells.Where(Function(c) c.Text.Length > 0)
                    lines.AddRange(cell.Text.Split(CChar(vbLf)).Select(Function(m) String.Join(vbTab, table.TableName, table.Rows.IndexOf(row) + 1, cell.Column, m)))
                Next
            Next
        Next
        Return lines
    End Function
End Class

Public Module Program
    Public Function Main(ByVal args() As String) As Integer
        Dim host As New Host(Host.Connect())
        Select Case If(args.Length > 1, args(0), "")
            Case "check"
                host.Format.LoadFolder(args(1))
                host.Errors().ForEach(AddressOf Console.WriteLine)
            Case "presample"
                Console.WriteLine(host.Handler.PopulatePreSamplingEdd(host.Format, host.Format.Package, args(2), args(1)))
                For Each table As DataTable In host.Format.Tables
                    If table.Rows.Count > 0 Then Print(table)
                Next
            Case "edit"
                host.Format.LoadFolder(args(1))
                For Each cell As GridCell In host.Edit(args(2), CInt(args(3)), args(4), args(5)).Cells.Values
                    If cell.Text.Length + cell.ErrorText.Length > 0 Then Console.WriteLine(String.Join(vbTab, cell.Column.Key, cell.Text, cell.ErrorText))
                Next
            Case "attach"
                host.Format.LoadFolder(args(1))
                Dim grid As New Grid(host.Format.Tables("Files_v1"), host.Handler)
                Dim row As GridRow = grid.Rows(CInt(args(2)) - 1)
                grid.ClickCellButton(row.Cells("file_name"))
                For Each column As String In {"file_name", "file_type", "file_date", "content"}
                    Console.WriteLine(column & vbTab & row.Cells(column).Value.ToString())
                Next
            Case "call"
                host.Format.LoadFolder(args(1))
                For Each called In host.CallFunction(args(2), args(3), If(args.Length > 4, args(4), Nothing))
                    Dim given = If(called.Target Is Nothing, {}, called.Target.Table.Columns.Cast(Of DataColumn).
                        Where(Function(c) Not called.Target.IsNull(c)).Select(Function(c) c.ColumnName & "=" & called.Target(c).ToString()))
                    Console.WriteLine(String.Join(vbTab, {called.Result.ToString()}.Concat(given)))
                Next
            Case Else
                Console.Error.WriteLine("usage: check <folder> | presample field|lab <task> | edit <folder> <section> <row> <column> <value> | attach <folder> <row> | call <folder> <section> <function> [table]")
                Return 2
        End Select
        Return 0
    End Function

    ''' <summary>A section as its EDD file, after a line with the file's name: the format's columns, tab-delimited.</summary>
    Private Sub Print(ByVal table As DataTable)
        Dim columns = table.Columns.OfType(Of EddColumn)()
        Console.WriteLine(table.TableName & ".txt")
        Console.WriteLine(String.Join(vbTab, columns.Select(Function(c) c.ColumnName)))
        For Each row As DataRow In table.Rows
            Console.WriteLine(String.Join(vbTab, columns.Select(Function(c) row(c))))
        Next
    End Sub
End Module
