' Plain stand-in for the host program's data grid: the cell event argument, cell, column, row and
' cells objects that the handler reads late-bound, and the host object whose AfterCellUpdate
' re-validates a cell.

Namespace EarthSoft.EDP.Grid

    Public Class CellEventArgs
        Public ReadOnly Cell As GridCell

        Public Sub New(cell As GridCell)
            Me.Cell = cell
        End Sub
    End Class

    Public Class GridColumn
        Public Key As String
    End Class

    Public Class GridRow
        Public ReadOnly ListObject As DataRowView
        Public ReadOnly Cells As GridCells

        Public Sub New(row As DataRow)
            ListObject = row.Table.DefaultView.Cast(Of DataRowView)().First(Function(v) v.Row Is row)
            Cells = New GridCells(Me)
        End Sub
    End Class

    Public Class GridCells
        Private ReadOnly row As GridRow

        Public Sub New(row As GridRow)
            Me.row = row
        End Sub

        Default Public ReadOnly Property Item(name As String) As GridCell
            Get
                Return New GridCell(row, name)
            End Get
        End Property
    End Class

    Public Class GridCell
        Public ReadOnly Row As GridRow
        Public ReadOnly Column As GridColumn

        Public Sub New(row As GridRow, columnName As String)
            Me.Row = row
            Column = New GridColumn With {.Key = columnName}
        End Sub

        ''' <summary>The cell's value is its row's column.</summary>
        Public Property Value As Object
            Get
                Return Row.ListObject.Row(Column.Key)
            End Get
            Set(value As Object)
                Row.ListObject.Row(Column.Key) = value
            End Set
        End Property
    End Class

    ''' <summary>The host's side of the grid: re-validating a cell sets its value again, so its column's
    ''' checks run.</summary>
    Public Class GridHost
        Public Sub AfterCellUpdate(sender As Object, cell As GridCell)
            cell.Value = cell.Value
        End Sub
    End Class

End Namespace
