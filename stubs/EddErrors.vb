' Stand-in for the host program's library: the error codes and the parsed error text of a cell.
Namespace SyreRa.EDP

    ''' <summary>
    ''' Error codes. The value of each name is its number: Err63 is 63, _Error_37 is 37.
    ''' </summary>
    Public Enum EddErrors
        Err1 = 1
        Err2 = 2
        Err3 = 3
        Err4 = 4
        Err5 = 5
        Err6 = 6
        Err7 = 7
        Err8 = 8
        Err9 = 9
        Err10 = 10
        Err11 = 11
        Err12 = 12
        Err13 = 13
        Err14 = 14
        Err15 = 15
        Err16 = 16
        Err17 = 17
        Err19 = 19
        Err20 = 20
        Err21 = 21
        Err22 = 22
        Err23 = 23
        Err24 = 24
        Err25 = 25
        Err26 = 26
        Err27 = 27
        Err28 = 28
        Err29 = 29
        Err30 = 30
        Err31 = 31
        Err32 = 32
        Err33 = 33
        Err34 = 34
        Err35 = 35
        Err36 = 36
        Err37 = 37
        Err38 = 38
        Err39 = 39
        Err40 = 40
        Err41 = 41
        Err42 = 42
        Err43 = 43
        Err44 = 44
        Err45 = 45
        Err46 = 46
        Err47 = 47
        Err48 = 48
        Err49 = 49
        Err50 = 50
        Err51 = 51
        Err52 = 52
        Err53 = 53
        Err54 = 54
        Err55 = 55
        Err56 = 56
        Err57 = 57
        Err58 = 58
        Err59 = 59
        Err60 = 60
        Err61 = 61
        Err62 = 62
        Err63 = 63
        Err65 = 65
        Err66 = 66
        Err69 = 69
        Err100 = 100
        Err101 = 101
        Err102 = 102
        Err103 = 103
        Err105 = 105
        Err106 = 106
        Err107 = 107
        Err108 = 108
        Err109 = 109
        Err110 = 110
        Err111 = 111
        Err112 = 112
        Err113 = 113
        Err114 = 114
        Err115 = 115
        _Error_04 = 4
        _Error_05 = 5
        _Error_06 = 6
        _Error_08 = 8
        _Error_10 = 10
        _Error_16 = 16
        _Error_19 = 19
        _Error_31 = 31
        _Error_32 = 32
        _Error_33 = 33
        _Error_34 = 34
        _Error_37 = 37
        _Error_45 = 45
        _Error_47 = 47
        _Error_65 = 65
        _Error_66 = 66
        BadDate = 9
        LocationDoesntExist = 15
        MissingDepth = 17
        NeedsDepth = 35
        InvalidQualifier = 104
    End Enum

    ''' <summary>
    ''' The codes found in one error text, each line of which starts with "[code]".
    ''' </summary>
    Public Class EddError

        Public Const ERR02 As EddErrors = EddErrors.Err2
        Public Const ERR11 As EddErrors = EddErrors.Err11
        Public Const ERR12 As EddErrors = EddErrors.Err12
        Public Const ERR13 As EddErrors = EddErrors.Err13
        Public Const ERR14 As EddErrors = EddErrors.Err14
        Public Const ERR66 As EddErrors = EddErrors.Err66
        Public Const ERR69 As EddErrors = EddErrors.Err69

        Private _codes As New List(Of String)

        Public Sub Parse(ByVal errorText As String)
            _codes = Lines(errorText).Select(Function(l) l.Substring(0, l.IndexOf("]"c) + 1)).ToList()
        End Sub

        Public Function Check(ByVal code As EddErrors) As Boolean
            Return _codes.Contains(Tag(code))
        End Function

        Friend Shared Function Tag(ByVal code As EddErrors) As String
            Return String.Format("[{0}]", CInt(code))
        End Function

        Friend Shared Function Lines(ByVal text As String) As String()
            Return If(text, "").Split(New String() {Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
        End Function

    End Class

End Namespace
