Imports System.IO

''' <summary>
''' Does the host's part as the example program does: the format from the output folder, a wired
''' handler, and EDD files opened through the handler.
''' </summary>
Friend Module Host

    Function Wire(ByRef efd As EddFormatDefinition) As JALLABEX2Handler
        efd = New EddFormatDefinition(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SOLRELIX.xsd"))
        Dim handler As New JALLABEX2Handler
        handler.AddDataHandlers(efd)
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

    Function Data(ByVal fileName As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", fileName)
    End Function

    Function Errors(ByVal row As DataRow, ByVal column As String) As String
        Return row.GetColumnError(column)
    End Function

End Module
