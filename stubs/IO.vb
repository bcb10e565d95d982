' Stand-in for the host program's library: the loaders that read an EDD file into the format's sections.

Namespace SyreRa.EDP.IO

    ''' <summary>
    ''' Fills sections from plain tables of text: every section is initialized, then gets all its
    ''' rows (each numbered in "line", the header being line 1), then every section is finalized.
    ''' </summary>
    Friend Module Loader

        Function Load(ByVal efd As EddFormatDefinition, ByVal sources As IEnumerable(Of DataTable)) As Boolean
            Dim pairs = sources.Where(Function(s) efd.Tables.Contains(s.TableName)).Select(Function(s) Tuple.Create(efd.GetTable(s.TableName), s)).ToList()
            pairs.ForEach(Sub(p) p.Item1.InitializeLoad())
            For Each pair In pairs
                Dim line As Integer = 1
                For Each source As DataRow In pair.Item2.Rows
                    line += 1
                    Dim row As DataRow = pair.Item1.NewRow()
                    row("line") = line
                    For Each column As DataColumn In pair.Item2.Columns
                        Dim value As String = Text(source(column))
                        If TypeOf pair.Item1.Columns(column.ColumnName) Is EddColumn AndAlso value.Length > 0 Then row(column.ColumnName) = value
                    Next
                    pair.Item1.Rows.Add(row)
                Next
            Next
            pairs.ForEach(Sub(p) p.Item1.FinalizeLoad())
            Return pairs.Count > 0
        End Function

        Function Text(ByVal value As Object) As String
            Return Convert.ToString(value, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' A table named after a section, its columns from the header row.
        ''' </summary>
        Function Delimited(ByVal stream As System.IO.Stream, ByVal name As String, ByVal delimiter As Char, ByVal qualifier As Char) As DataTable
            Dim table As New DataTable(name)
            Using parser As New TextFieldParser(stream)
                parser.SetDelimiters(delimiter.ToString)
                parser.HasFieldsEnclosedInQuotes = (qualifier = """"c)
                parser.TrimWhiteSpace = False
                For Each header As String In parser.ReadFields()
                    table.Columns.Add(header.Trim())
                Next
                While Not parser.EndOfData
                    table.Rows.Add(parser.ReadFields().Take(table.Columns.Count).ToArray())
                End While
            End Using
            Return table
        End Function

        ''' <summary>
        ''' The section named in a file name: the last part before the extension, so
        ''' "site.Location_v4.txt" names Location_v4.
        ''' </summary>
        Function SectionName(ByVal filename As String) As String
            Return System.IO.Path.GetFileNameWithoutExtension(filename).Split("."c).Last()
        End Function

    End Module

    Public Class TextFile

        Public Shared Function LoadFile(ByVal filename As String, ByVal table As EddTable, Optional ByVal delimiter As Char = ControlChars.Tab, Optional ByVal qualifier As Char = """"c) As Boolean
            Using stream As System.IO.Stream = System.IO.File.OpenRead(filename)
                Return Load(CType(table.DataSet, EddFormatDefinition), {Delimited(stream, table.TableName, delimiter, qualifier)})
            End Using
        End Function

    End Class

    Public Class XmlFile

        ''' <summary>
        ''' Each element named after a section is a row; its child elements are the columns.
        ''' </summary>
        Public Shared Function LoadFile(ByVal filename As String, ByVal efd As EddFormatDefinition) As Boolean
            Dim data As New DataSet
            data.ReadXml(filename, XmlReadMode.InferSchema)
            Return Load(efd, data.Tables.Cast(Of DataTable))
        End Function

    End Class

    Public Class ExcelFile

        ''' <summary>
        ''' One sheet per section, named after it, with a header row.
        ''' </summary>
        Public Shared Function LoadWorkbook(ByVal filename As String, ByVal efd As EddFormatDefinition) As Boolean
            Dim sheets As DataSet = ReadSheets(filename, False)
            For Each sheet As DataTable In sheets.Tables
                For Each column As DataColumn In sheet.Columns
                    column.ColumnName = Text(sheet.Rows(0)(column)).Trim()
                Next
                sheet.Rows.RemoveAt(0)
            Next
            Return Load(efd, sheets.Tables.Cast(Of DataTable))
        End Function

        ''' <summary>
        ''' The first sheet as it stands: the header is row 0, a blank cell is DBNull.
        ''' </summary>
        Public Shared Function ImportWorkbook(ByVal filename As String) As DataSet
            Return ReadSheets(filename, True)
        End Function

        Private Shared Function ReadSheets(ByVal filename As String, ByVal firstOnly As Boolean) As DataSet
            Dim result As New DataSet
            Using stream As System.IO.Stream = System.IO.File.OpenRead(filename), reader As IExcelDataReader = ExcelReaderFactory.CreateReader(stream)
                Do
                    Dim sheet As DataTable = result.Tables.Add(reader.Name)
                    For i As Integer = 1 To reader.FieldCount
                        sheet.Columns.Add("F" & i)
                    Next
                    While reader.Read()
                        sheet.Rows.Add(Enumerable.Range(0, reader.FieldCount).Select(Function(i) Cell(reader.GetValue(i))).ToArray())
                    End While
                Loop While Not firstOnly AndAlso reader.NextResult()
            End Using
            Return result
        End Function

        Private Shared Function Cell(ByVal value As Object) As Object
            If value Is Nothing OrElse Text(value).Trim().Length = 0 Then Return DBNull.Value
            Return Text(value)
        End Function

    End Class

    Public Class ZipFile

        ''' <summary>
        ''' One tab-delimited entry per section, the section named in the entry's name.
        ''' </summary>
        Public Shared Function LoadFile(ByVal filename As String, ByVal efd As EddFormatDefinition) As Boolean
            Dim tables As New List(Of DataTable)
            Using archive As System.IO.Compression.ZipArchive = System.IO.Compression.ZipFile.OpenRead(filename)
                For Each entry As System.IO.Compression.ZipArchiveEntry In archive.Entries
                    Using stream As System.IO.Stream = entry.Open()
                        tables.Add(Delimited(stream, SectionName(entry.Name), ControlChars.Tab, """"c))
                    End Using
                Next
            End Using
            Return Load(efd, tables)
        End Function

    End Class

    Public Class MdbFile

        ''' <summary>
        ''' One Access table per section, read through mdbtools.
        ''' </summary>
        Public Shared Function LoadDatabase(ByVal filename As String, ByVal efd As EddFormatDefinition) As Boolean
            Dim tables As New List(Of DataTable)
            For Each name As String In Run("mdb-tables", "-1", filename).Split({ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                Using stream As New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(Run("mdb-export", "-D", "%Y-%m-%d %H:%M:%S", filename, name)))
                    tables.Add(Delimited(stream, name.Trim(), ","c, """"c))
                End Using
            Next
            Return Load(efd, tables)
        End Function

        Private Shared Function Run(ByVal program As String, ByVal ParamArray arguments() As String) As String
            Dim info As New System.Diagnostics.ProcessStartInfo(program, String.Join(" ", arguments.Select(Function(a) """" & a & """"))) With {.UseShellExecute = False, .RedirectStandardOutput = True}
            Using process As System.Diagnostics.Process = System.Diagnostics.Process.Start(info)
                Dim output As String = process.StandardOutput.ReadToEnd()
                process.WaitForExit()
                Return output
            End Using
        End Function

    End Class

End Namespace
