' Stand-in for the host's data-entry grid, which can't be had (src/ binds to it late): the event
' argument of its cell events, and the host object whose AfterCellUpdate re-checks a cell.
Namespace EarthSoft.EDP

    Public Class GridCellEventArgs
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

        Public Sub New(listObject As DataRowView)
            Me.ListObject = listObject
            Cells = New GridCells(Me)
        End Sub
    End Class

    Public Class GridCells
        Private ReadOnly row As GridRow

        Public Sub New(row As GridRow)
            Me.row = row
        End Sub

        Default Public ReadOnly Property Item(key As String) As GridCell
            Get
                Return New GridCell(row, key)
            End Get
        End Property
    End Class

    ''' <summary>A cell reads and writes its row's value.</summary>
    Public Class GridCell
        Public ReadOnly Row As GridRow
        Public ReadOnly Column As GridColumn

        Public Sub New(row As GridRow, key As String)
            Me.Row = row
            Column = New GridColumn With {.Key = key}
        End Sub

        Public Property Value As Object
            Get
                Return Row.ListObject.Row(Column.Key)
            End Get
            Set(value As Object)
                Row.ListObject.Row(Column.Key) = value
            End Set
        End Property

        Public ReadOnly Property Text As String
            Get
                Return Value.ToString
            End Get
        End Property
    End Class

    ''' <summary>The host object that a grid event hands the handler.</summary>
    Public Class GridHost
        Private ReadOnly Efd As EddFormatDefinition

        Public Sub New(efd As EddFormatDefinition)
            Me.Efd = efd
        End Sub

        Public Sub AfterCellUpdate(sender As Object, cell As GridCell)
            Efd.CheckValue(cell.Row.ListObject.Row, CType(cell.Row.ListObject.Row.Table.Columns(cell.Column.Key), EddColumn))
        End Sub
    End Class

End Namespace
