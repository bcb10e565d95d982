' Stand-in for the host program: the grid that shows a section, and the host form's cell update.
Namespace SyreRa.EDP

    ''' <summary>
    ''' One cell of the grid: the value of one column in one row.
    ''' </summary>
    Public Class GridCell

        Public ReadOnly Property Row As GridRow
        Public ReadOnly Property Column As GridColumn
        Public Property ErrorText As String = ""

        Public Sub New(ByVal row As GridRow, ByVal key As String)
            Me.Row = row
            Column = New GridColumn With {.Key = key}
        End Sub

        ''' <summary>
        ''' Writing the value writes the row, so the section's column checks run.
        ''' </summary>
        Public Property Value As Object
            Get
                Return Row.ListObject(Column.Key)
            End Get
            Set(ByVal value As Object)
                Row.ListObject.Row(Column.Key) = If(value, DBNull.Value)
            End Set
        End Property

    End Class

    Public Class GridColumn
        Public Property Key As String
    End Class

    Public Class GridRow

        Private ReadOnly _cells As New Dictionary(Of String, GridCell)(StringComparer.OrdinalIgnoreCase)

        Public ReadOnly Property ListObject As DataRowView

        Public Sub New(ByVal listObject As DataRowView)
            Me.ListObject = listObject
        End Sub

        Public ReadOnly Property Cells As GridRow
            Get
                Return Me
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal key As String) As GridCell
            Get
                If Not _cells.ContainsKey(key) Then _cells.Add(key, New GridCell(Me, key))
                Return _cells(key)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' The arguments of a grid event on one cell.
    ''' </summary>
    Public Class CellEventArgs

        Public ReadOnly Property Cell As GridCell

        Public Sub New(ByVal cell As GridCell)
            Me.Cell = cell
        End Sub

    End Class

    ''' <summary>
    ''' The host form that holds the grid.
    ''' </summary>
    Public Class EdpForm

        ''' <summary>
        ''' Sets the cell's value again, so its checks run, and shows its column error on the cell.
        ''' </summary>
        Public Sub AfterCellUpdate(ByVal sender As Object, ByVal cell As GridCell)
            cell.Value = cell.Value
            cell.ErrorText = cell.Row.ListObject.Row.GetColumnError(cell.Column.Key)
        End Sub

    End Class

End Namespace
