' Plays the host program's part: loads the format, wires the handler, opens the EDD files named
' on the command line and prints every error the handler's rules give.

Module Program

    Function Main(ByVal args() As String) As Integer
        Dim efd As New EddFormatDefinition(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SOLRELIX.xsd"))
        Dim handler As New SOLRELIX.JALLABEX2Handler
        handler.AddDataHandlers(efd)
        Dim files As New List(Of String)
        Dim facility As Integer = 0
        Dim database As String = Nothing
        ' Each flag takes its value by advancing i, so that next argument is consumed here and
        ' never added as a file name.
        For i As Integer = 0 To args.Length - 1
            Select Case args(i)
                Case "--ref"
                    i += 1
                    efd.package.ReadXml(args(i))
                Case "--db"
                    i += 1
                    database = args(i)
                Case "--facility"
                    i += 1
                    facility = CInt(args(i))
                Case Else
                    files.Add(args(i))
            End Select
        Next
        ' The connection is built only after all arguments are read, so --facility may come before
        ' or after --db.
        If database IsNot Nothing Then
            Dim connection As New SqliteConnection("Data Source=" & database)
            connection.Open()
            efd.package.Connection = New SyreRa.Common.Data.Connection(connection, facility)
        End If
        For Each file As String In files
            efd.EddFilename = file
            ' The last dot-separated part of the name without its extension is passed, so
            ' "a.b.JALLABEX2.txt" gives "JALLABEX2".
            handler.Open(file, efd, Path.GetFileNameWithoutExtension(file).Split("."c).Last())
        Next
        ' Errors are printed only after every file is opened, so each table lists rows from all
        ' files together.
        For Each table As DataTable In efd.Tables
            For Each row As DataRow In table.Rows
                Console.WriteLine("{0} line {1}: {2}", table.TableName, row("line"), row(0))
                ' Multi-line error text is joined with "; " so each error stays on one output
                ' line.
                If row.RowError.Length > 0 Then Console.WriteLine("  row: {0}", row.RowError.Replace(Environment.NewLine, "; "))
                For Each column As DataColumn In row.GetColumnsInError()
                    Console.WriteLine("  {0}: {1}", column.ColumnName, row.GetColumnError(column).Replace(Environment.NewLine, "; "))
                Next
            Next
        Next
        ' Returns 0 whatever errors were printed.
        Return 0
    End Function

End Module
