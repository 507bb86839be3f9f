' Stands in for the host program's grid (EDP): one section's rows shown as cells, each with the
' text and the error that it shows. The grid is also the edp object that the handler's grid
' members are handed, and it calls them when a cell is edited or its button clicked.
Namespace EarthSoft.EDP

    Public Class Grid
        Private ReadOnly _handler As EddCustomHandler

        Public ReadOnly Property Rows As List(Of GridRow)

        Public Sub New(ByVal table As DataTable, ByVal handler As EddCustomHandler)
            _handler = handler
            Rows = table.DefaultView.Cast(Of DataRowView)().Select(Function(view) New GridRow(view)).ToList()
        End Sub

        ''' <summary>The cell shows its current value and its column's current error in the row.</summary>
        Public Sub AfterCellUpdate(ByVal sender As Object, ByVal cell As GridCell)
            cell.Refresh()
        End Sub

        ''' <summary>A person's edit: sets the value, refreshes the cell and hands the edit to the handler.</summary>
        Public Sub Edit(ByVal cell As GridCell, ByVal value As Object)
            cell.Value = value
            AfterCellUpdate(Me, cell)
            _handler.Grid_AfterCellUpdate(Me, New GridCellEventArgs(cell), Me)
        End Sub

        Public Sub ClickCellButton(ByVal cell As GridCell)
            _handler.Grid_ClickCellButton(Me, New GridCellEventArgs(cell), Me)
        End Sub
    End Class

    Public Class GridRow
        Public ReadOnly Property ListObject As DataRowView
        Public ReadOnly Property Cells As New Dictionary(Of String, GridCell)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(ByVal view As DataRowView)
            ListObject = view
            For Each column As DataColumn In view.DataView.Table.Columns
                Cells.Add(column.ColumnName, New GridCell(Me, New GridColumn With {.Key = column.ColumnName}))
                Cells(column.ColumnName).Refresh()
            Next
        End Sub
    End Class

    Public Class GridColumn
        Public Property Key As String
    End Class

    Public Class GridCell
        Public ReadOnly Property Row As GridRow
        Public ReadOnly Property Column As GridColumn
        ''' <summary>What the cell shows: its value and its error, as of its last refresh.</summary>
        Public Property Text As String
        Public Property ErrorText As String

        Public Sub Refresh()
            Text = Value.ToString()
            ErrorText = Row.ListObject.Row.GetColumnError(Column.Key)
        End Sub

        Public Sub New(ByVal row As GridRow, ByVal column As GridColumn)
            Me.Row = row
            Me.Column = column
        End Sub

        ''' <summary>The value in the DataRow, read and written through.</summary>
        Public Property Value As Object
            Get
                Return Row.ListObject.Row(Column.Key)
            End Get
            Set(ByVal value As Object)
                Row.ListObject.Row(Column.Key) = value
            End Set
        End Property
    End Class

    Public Class GridCellEventArgs
        Inherits EventArgs

        Public ReadOnly Property Cell As GridCell

        Public Sub New(ByVal cell As GridCell)
            Me.Cell = cell
        End Sub
    End Class

End Namespace
