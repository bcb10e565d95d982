' Stand-in for the host program's library: a format definition built from the format's .xsd,
' and the package of reference tables that the host fills.

Namespace SyreRa.EDP

    ''' <summary>
    ''' A DataSet of EddTables, one per section of the format, each ending in a plain Integer
    ''' column "line" that the loaders number. Relations come from the schema's keyrefs and stay
    ''' out of DataSet.Relations.
    ''' </summary>
    Public Class EddFormatDefinition
        Inherits DataSet

        Public Property Filename As String
        Public Property EddFilename As String = ""
        Public Property CommentIndicator As String = "#"
        Public Property Schema As XmlSchema
        Public Property package As New EddPackage

        Public Sub New(ByVal filename As String)
            Me.Filename = filename
            Dim plain As New DataSet
            plain.ReadXmlSchema(filename)
            DataSetName = plain.DataSetName
            EnforceConstraints = False
            For Each source As DataTable In plain.Tables
                Dim table As New EddTable(source.TableName)
                For Each sourceColumn As DataColumn In source.Columns
                    Dim column As New EddColumn(sourceColumn.ColumnName)
                    column.DefinedTypeName = sourceColumn.DataType.Name
                    column.DefinedLength = sourceColumn.MaxLength
                    table.Columns.Add(column)
                Next
                table.Columns.Add("line", GetType(Integer))
                table.PrimaryKey = Columns(table, source.PrimaryKey)
                Tables.Add(table)
            Next
            For Each source As DataRelation In plain.Relations
                Dim parent As EddTable = GetTable(source.ParentTable.TableName)
                Dim child As EddTable = GetTable(source.ChildTable.TableName)
                Dim parentColumns() As DataColumn = Columns(parent, source.ParentColumns)
                Dim childColumns() As DataColumn = Columns(child, source.ChildColumns)
                Dim relation As New EddRelation(New DataRelation(source.RelationName, parentColumns, childColumns, False), parentColumns, childColumns)
                parent.ChildRelations.Add(relation)
                child.ParentRelations.Add(relation)
            Next
            Dim schemas As New XmlSchemaSet
            Schema = schemas.Add(Nothing, filename)
            schemas.Compile()
        End Sub

        Public Function GetTable(ByVal name As String) As EddTable
            Return CType(Tables(name), EddTable)
        End Function

        Private Shared Function Columns(ByVal table As DataTable, ByVal source() As DataColumn) As DataColumn()
            Return source.Select(Function(c) table.Columns(c.ColumnName)).ToArray()
        End Function

    End Class

    ''' <summary>
    ''' The reference tables the handler reads, filled by the host, and the database connection
    ''' when the host has one.
    ''' </summary>
    Public Class EddPackage
        Inherits DataSet

        Public Property Connection As SyreRa.Common.Data.Connection

        Public Sub New()
            AddTable("rt_sample_type", "sample_type_code", "sample_type_class", "needs_parent_sample")
            Tables("rt_sample_type").PrimaryKey = {Tables("rt_sample_type").Columns(0)}
            AddTable("rt_matrix", "matrix_code", "matrix_class")
            AddTable("rt_county", "county_code", "state_code")
            AddTable("rt_analyte", "cas_rn", "chemical_name")
            AddTable("rt_file_type", "file_type")
            AddTable("rt_qualifier", "qualifier")
            AddTable("dt_location", "facility_id", "sys_loc_code")
            AddTable("dt_subfacility", "facility_id", "subfacility_code")
            Tables("dt_location").Columns("facility_id").DataType = GetType(Integer)
            Tables("dt_subfacility").Columns("facility_id").DataType = GetType(Integer)
        End Sub

        Private Sub AddTable(ByVal name As String, ByVal ParamArray columns() As String)
            Dim table As DataTable = Tables.Add(name)
            For Each column As String In columns
                table.Columns.Add(column)
            Next
        End Sub

    End Class

End Namespace
