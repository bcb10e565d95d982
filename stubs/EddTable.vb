' Stand-in for the host program's library: sections, their columns, lookups and relations.

Namespace SyreRa.EDP

    ''' <summary>
    ''' One section of the format. A load raises BeforeDataLoad, adds its rows, then FinalizeLoad
    ''' sets every cell once more so the column checks see the whole EDD, commits the rows (each
    ''' raises RowChanged) and raises AfterDataLoad.
    ''' </summary>
    Public Class EddTable
        Inherits DataTable

        Public Event BeforeDataLoad(ByVal eddTable As EddTable)
        Public Event AfterDataLoad(ByVal eddTable As EddTable)

        Public Shadows ReadOnly Property ParentRelations As New EddRelationCollection(True)
        Public Shadows ReadOnly Property ChildRelations As New EddRelationCollection(False)

        Public Sub New(ByVal name As String)
            MyBase.New(name)
        End Sub

        Public Sub InitializeLoad()
            RaiseEvent BeforeDataLoad(Me)
        End Sub

        Public Sub FinalizeLoad()
            For Each row As DataRow In Rows
                For Each column As DataColumn In Columns
                    If TypeOf column Is EddColumn Then row(column) = row(column)
                Next
            Next
            AcceptChanges()
            RaiseEvent AfterDataLoad(Me)
        End Sub

    End Class

    ''' <summary>
    ''' A column of a section. Values are kept as text; DefinedTypeName and DefinedLength tell what
    ''' the format says of them.
    ''' </summary>
    Public Class EddColumn
        Inherits DataColumn

        Public Enum DateTimeTypes
            OADate
            DateOnly
            TimeOnly
        End Enum

        Public Property DefinedLength As Integer
        Public Property DefinedTypeName As String
        Public Property DateTimeType As DateTimeTypes
        Public Property Lookup As EddLookup
        Public Property ParentRelations As List(Of EddRelation)

        Public Sub New(ByVal name As String)
            MyBase.New(name)
        End Sub

    End Class

    ''' <summary>
    ''' The valid values of a column: a view of a reference table, sorted by its code.
    ''' </summary>
    Public Class EddLookup
        Inherits DataView

        Public Sub New(ByVal table As DataTable, ByVal sort As String)
            MyBase.New(table, "", sort, DataViewRowState.CurrentRows)
        End Sub

    End Class

    ''' <summary>
    ''' A relation between two sections, found by value: it is never added to DataSet.Relations,
    ''' so it sets no constraint.
    ''' </summary>
    Public Class EddRelation

        Private ReadOnly _relation As DataRelation

        Public ReadOnly Property ParentColumns As DataColumn()
        Public ReadOnly Property ChildColumns As DataColumn()

        Public Sub New(ByVal relation As DataRelation, ByVal parentColumns() As DataColumn, ByVal childColumns() As DataColumn)
            _relation = relation
            Me.ParentColumns = parentColumns
            Me.ChildColumns = childColumns
        End Sub

        Public ReadOnly Property RelationName As String
            Get
                Return _relation.RelationName
            End Get
        End Property

        Public ReadOnly Property ParentTable As DataTable
            Get
                Return ParentColumns(0).Table
            End Get
        End Property

        Public Function GetParentRow(ByVal row As DataRow) As DataRow
            Return Matches(ParentColumns, row, ChildColumns).FirstOrDefault()
        End Function

        Public Function GetChildRows(ByVal row As DataRow) As DataRow()
            Return Matches(ChildColumns, row, ParentColumns).ToArray()
        End Function

        Private Shared Function Matches(ByVal columns() As DataColumn, ByVal row As DataRow, ByVal rowColumns() As DataColumn) As IEnumerable(Of DataRow)
            Dim values() As String = rowColumns.Select(Function(c) row(c).ToString).ToArray()
            Return columns(0).Table.Rows.Cast(Of DataRow).Where(Function(r) r.RowState <> DataRowState.Deleted AndAlso
                Enumerable.Range(0, columns.Length).All(Function(i) Not r.IsNull(columns(i)) AndAlso r(columns(i)).ToString = values(i)))
        End Function

    End Class

    ''' <summary>
    ''' A section's relations by name. On the child side each relation is also listed in its child
    ''' columns' ParentRelations.
    ''' </summary>
    Public Class EddRelationCollection
        Inherits KeyedCollection(Of String, EddRelation)

        Private ReadOnly _childSide As Boolean

        Public Sub New(ByVal childSide As Boolean)
            _childSide = childSide
        End Sub

        Protected Overrides Function GetKeyForItem(ByVal item As EddRelation) As String
            Return item.RelationName
        End Function

        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As EddRelation)
            MyBase.InsertItem(index, item)
            If Not _childSide Then Return
            For Each column As EddColumn In item.ChildColumns.OfType(Of EddColumn)()
                If column.ParentRelations Is Nothing Then column.ParentRelations = New List(Of EddRelation)
                column.ParentRelations.Add(item)
            Next
        End Sub

    End Class

End Namespace
