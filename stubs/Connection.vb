' Stand-in for the host program's library: the database connection of the host and its message box.
Namespace SyreRa.Common.Data

    ''' <summary>
    ''' Wraps an open ADO.NET connection to the target database for one facility.
    ''' </summary>
    Public Class Connection

        Public Enum Ids
            Sample
        End Enum

        Private ReadOnly _connection As IDbConnection

        Public ReadOnly Property FacilityId As Integer

        Public Sub New(ByVal connection As IDbConnection, ByVal facilityId As Integer)
            _connection = connection
            Me.FacilityId = facilityId
        End Sub

        Public ReadOnly Property Database As String
            Get
                Return _connection.Database
            End Get
        End Property

        ''' <summary>
        ''' Loads the query's rows into the named table of ds, creating it when missing.
        ''' </summary>
        Public Sub Fill(ByVal ds As DataSet, ByVal tableName As String, ByVal sql As String)
            If Not ds.Tables.Contains(tableName) Then ds.Tables.Add(tableName)
            Using command As IDbCommand = CreateCommand(sql), reader As IDataReader = command.ExecuteReader()
                ds.Tables(tableName).Load(reader)
            End Using
        End Sub

        ''' <summary>
        ''' The first column of the first row, or Nothing when there is no row or it is null.
        ''' </summary>
        Public Function ExecuteScalar(ByVal sql As String) As Object
            Using command As IDbCommand = CreateCommand(sql)
                Dim value As Object = command.ExecuteScalar()
                Return If(value Is DBNull.Value, Nothing, value)
            End Using
        End Function

        ''' <summary>
        ''' The next free id of the kind asked for.
        ''' </summary>
        Public Function NewId(ByVal id As Ids) As Integer
            Return CInt(ExecuteScalar("select coalesce(max(sample_id), 0) + 1 from dt_sample"))
        End Function

        Private Function CreateCommand(ByVal sql As String) As IDbCommand
            Dim result As IDbCommand = _connection.CreateCommand()
            result.CommandText = sql
            Return result
        End Function

    End Class

End Namespace

Namespace SyreRa.Common

    ''' <summary>
    ''' Shows an error to the user; here it goes to standard error.
    ''' </summary>
    Public Class Message

        Public Shared Sub Show(ByVal ex As Exception)
            Console.Error.WriteLine(ex.ToString())
        End Sub

    End Class

End Namespace
