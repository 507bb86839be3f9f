' Stands in for the host program (EDP): the format definition (a DataSet read from the format's
' .xsd), its tables, columns and relations, the package of reference tables, and the loading of
' an EDD folder of tab-delimited <Section>.txt files.
Imports System.IO
Imports System.Xml.Schema
Imports EarthSoft.Common.Data

Namespace EarthSoft.EDP

    Public Class EddFormatDefinition
        Inherits DataSet

        Public ReadOnly Property Package As EddPackage
        Public ReadOnly Property Schema As XmlSchema

        Public Sub New(ByVal xsdFile As String, ByVal package As EddPackage)
            Me.Package = package
            Using reader As New StreamReader(xsdFile)
                Schema = XmlSchema.Read(reader, Nothing)
            End Using
            Dim source As New DataSet
            source.ReadXmlSchema(xsdFile)
            DataSetName = source.DataSetName
            For Each table As DataTable In source.Tables
                Dim format As New EddTable(table.TableName)
                For Each column As DataColumn In table.Columns
                    format.Columns.Add(New EddColumn(column.ColumnName, column.MaxLength))
                Next
                format.PrimaryKey = table.PrimaryKey.Select(Function(c) format.Columns(c.ColumnName)).ToArray()
                Tables.Add(format)
            Next
            For Each relation As DataRelation In source.Relations
                Relations.Add(New EddRelation(relation.RelationName,
                                              Tables(relation.ParentTable.TableName).Columns(relation.ParentColumns(0).ColumnName),
                                              Tables(relation.ChildTable.TableName).Columns(relation.ChildColumns(0).ColumnName)))
            Next
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return DataSetName
            End Get
        End Property

        Public Function IsCommentRow(ByVal row As DataRow) As Boolean
            Return row(0).ToString().StartsWith("#")
        End Function

        ''' <summary>
        ''' Adds the rows of each section's file (first line the column names, a blank field is
        ''' null), then sets every cell of every row to its own value again, so that each cell's
        ''' handler runs with all sections present.
        ''' </summary>
        Public Sub LoadFolder(ByVal folder As String)
            Dim added As New List(Of DataRow)
            For Each table As DataTable In Tables
                Dim file As String = Path.Combine(folder, table.TableName & ".txt")
                If Not IO.File.Exists(file) Then Continue For
                Dim lines() As String = IO.File.ReadAllLines(file)
                Dim names() As String = lines(0).Split(ControlChars.Tab)
                For Each line As String In lines.Skip(1).Where(Function(l) l.Length > 0)
                    Dim fields() As String = line.Split(ControlChars.Tab)
                    Dim row As DataRow = table.NewRow()
                    For i As Integer = 0 To Math.Min(names.Length, fields.Length) - 1
                        If fields(i).Length > 0 Then row(names(i)) = fields(i)
                    Next
                    table.Rows.Add(row)
                    added.Add(row)
                Next
            Next
            For Each row As DataRow In added
                For Each column As DataColumn In row.Table.Columns
                    row(column) = row(column)
                Next
            Next
        End Sub
    End Class

    Public Class EddTable
        Inherits DataTable

        Public Sub New(ByVal name As String)
            MyBase.New(name)
        End Sub

        Public Sub InitializeLoad()
            BeginLoadData()
        End Sub

        Public Sub FinalizeLoad()
            EndLoadData()
        End Sub
    End Class

    Public Class EddColumn
        Inherits DataColumn

        ''' <summary>The schema's maxLength, -1 where it gives none.</summary>
        Public ReadOnly Property DefinedLength As Integer

        Public Sub New(ByVal name As String, ByVal definedLength As Integer)
            MyBase.New(name, GetType(String))
            Me.DefinedLength = definedLength
        End Sub

        ''' <summary>
        ''' The package table whose first column has this column's name, sorted on it; Nothing
        ''' where the package has none.
        ''' </summary>
        Public ReadOnly Property Lookup As DataView
            Get
                Dim format As EddFormatDefinition = TryCast(Table.DataSet, EddFormatDefinition)
                If format Is Nothing OrElse format.Package Is Nothing Then Return Nothing
                For Each source As DataTable In format.Package.Tables
                    If source.Columns(0).ColumnName = ColumnName Then
                        Return New DataView(source, "", ColumnName, DataViewRowState.CurrentRows)
                    End If
                Next
                Return Nothing
            End Get
        End Property
    End Class

    Public Class EddRelation
        Inherits DataRelation

        Public Sub New(ByVal name As String, ByVal parent As DataColumn, ByVal child As DataColumn)
            MyBase.New(name, parent, child, False)
        End Sub

        Public Function GetParentRow(ByVal row As DataRow) As DataRow
            Return row.GetParentRow(Me)
        End Function

        Public Function GetChildRows(ByVal row As DataRow) As DataRow()
            Return row.GetChildRows(Me)
        End Function
    End Class

    ''' <summary>
    ''' The package: with a connection, the reference tables that the checks read, keyed on their
    ''' first column.
    ''' </summary>
    Public Class EddPackage
        Inherits DataSet

        Public ReadOnly Property Connection As Connection

        Public Sub New(ByVal connection As Connection)
            Me.Connection = connection
            If connection Is Nothing Then Return
            For Each name As String In {"rt_company", "rt_sample_type", "rt_qualifier", "rt_file_type"}
                connection.Fill(Me, name, New SafeSqlString("select * from " & name))
                Tables(name).PrimaryKey = {Tables(name).Columns(0)}
            Next
        End Sub
    End Class

End Namespace
