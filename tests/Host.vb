''' <summary>
''' Does the host's part as the example program does: the format from the output folder, a wired
''' handler, the package filled from a reference file, and EDD files opened through the handler.
''' </summary>
Friend Module Host

    Function Wire(ByRef efd As EddFormatDefinition) As JALLABEX2Handler
        efd = New EddFormatDefinition(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SOLRELIX.xsd"))
        Dim handler As New JALLABEX2Handler
        handler.AddDataHandlers(efd)
        efd.package.ReadXml(Data("ref.xml"))
        Return handler
    End Function

    ''' <summary>
    ''' Writes text to a file of that name in a folder of its own and opens it for its section.
    ''' </summary>
    Function Open(ByVal handler As JALLABEX2Handler, ByVal efd As EddFormatDefinition, ByVal fileName As String, ByVal ParamArray lines() As String) As Boolean
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(folder)
        File.WriteAllLines(Path.Combine(folder, fileName), lines)
        Return handler.Open(Path.Combine(folder, fileName), efd, Path.GetFileNameWithoutExtension(fileName).Split("."c).Last())
    End Function

    ''' <summary>
    ''' Opens one .xml EDD that holds every section given: its name, its column names separated by
    ''' spaces, then one line per row with the values separated by "|" (an empty value is left out).
    ''' </summary>
    Function OpenXml(ByVal handler As JALLABEX2Handler, ByVal efd As EddFormatDefinition, ByVal ParamArray sections()() As String) As Boolean
        Dim root As New XElement("SOLRELIX")
        For Each section As String() In sections
            Dim columns() As String = section(1).Split(" "c)
            For Each line As String In section.Skip(2)
                Dim values() As String = line.Split("|"c)
                root.Add(New XElement(section(0), columns.Select(Function(c, i) New XElement(c, values(i))).Where(Function(x) x.Value.Length > 0)))
            Next
        Next
        Return Open(handler, efd, "edd.xml", root.ToString())
    End Function

    ''' <summary>
    ''' The codes of a cell's errors, or of the row's errors without a column, as "[11] [47]".
    ''' </summary>
    Function Codes(ByVal row As DataRow, Optional ByVal column As String = Nothing) As String
        Dim text As String = If(column Is Nothing, row.RowError, row.GetColumnError(column))
        Return String.Join(" ", text.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.Substring(0, l.IndexOf("]"c) + 1)))
    End Function

    ''' <summary>
    ''' Connects the package, as the host does, to a new SQLite database made by the statements given.
    ''' </summary>
    Sub Connect(ByVal efd As EddFormatDefinition, ByVal facilityId As Integer, ByVal ParamArray statements() As String)
        Dim connection As New SqliteConnection("Data Source=" & Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".sqlite"))
        connection.Open()
        For Each statement As String In statements
            Using command As New SqliteCommand(statement, connection)
                command.ExecuteNonQuery()
            End Using
        Next
        efd.package.Connection = New SyreRa.Common.Data.Connection(connection, facilityId)
    End Sub

    ''' <summary>
    ''' A new row of a section, its columns set from pairs of a name and a value.
    ''' </summary>
    Function NewRow(ByVal efd As EddFormatDefinition, ByVal section As String, ByVal ParamArray values() As String) As DataRow
        Dim row As DataRow = efd.Tables(section).NewRow()
        For i As Integer = 0 To values.Length - 1 Step 2
            row(values(i)) = values(i + 1)
        Next
        Return row
    End Function

    Function Data(ByVal fileName As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", fileName)
    End Function

End Module
