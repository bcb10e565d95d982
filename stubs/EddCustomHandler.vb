' Stand-in for the host program's library: the base class that a format handler inherits.
Namespace SyreRa.EDP

    ''' <summary>
    ''' Base of every format handler. An error is one line "[code] message" in the cell's column
    ''' error, or in the row error for the row forms.
    ''' </summary>
    Public Class EddCustomHandler

        Protected _Err As New EddError

        ''' <summary>
        ''' Alternate key of a test: the columns that identify one dt_test row.
        ''' </summary>
        Public Structure TestAlternateKey
            Public sample_id As Integer
            Public analytic_method As String
            Public analysis_date As DateTime
            Public fraction As String
            Public test_type As String
            Public column_number As String
        End Structure

        Public Overridable ReadOnly Property edpSubmit_Url() As String
            Get
                Return ""
            End Get
        End Property

        Public Overridable Property Err() As EddError
            Get
                Return _Err
            End Get
            Set(ByVal value As EddError)
                _Err = value
            End Set
        End Property

        ''' <summary>
        ''' The host's own text for a code.
        ''' </summary>
        Public Overridable Function ErrorMessage(ByVal err As EddErrors) As String
            Select Case err
                Case EddErrors.Err65
                    Return "No matching record was found in the related section."
                Case EddErrors.Err66
                    Return "A required value is missing."
                Case EddErrors.Err69
                    Return "Value is not in the list of valid values."
                Case EddErrors.InvalidQualifier
                    Return "Each qualifier must be a valid qualifier code."
                Case Else
                    Return String.Format("Error {0}.", CInt(err))
            End Select
        End Function

        Public Overridable Sub AddDataHandlers(ByRef efd As EddFormatDefinition)
        End Sub

        Public Overridable Function Open(ByVal filename As String, ByRef efd As EddFormatDefinition, Optional ByVal tablename As String = "") As Boolean
            Return IO.TextFile.LoadFile(filename, efd.GetTable(tablename))
        End Function

        Public Overridable Sub SetupOpenFileDialog(ByVal dialog As Object, ByVal formatName As String)
        End Sub

        Public Overridable Sub Grid_AfterCellUpdate(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        End Sub

        Public Overridable Sub Grid_ClickCellButton(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        End Sub

        Public Sub AddError(ByVal row As DataRow, ByVal column As DataColumn, ByVal code As EddErrors)
            row.SetColumnError(column, AddLine(row.GetColumnError(column), code))
        End Sub

        Public Sub RemoveError(ByVal row As DataRow, ByVal column As DataColumn, ByVal code As EddErrors)
            row.SetColumnError(column, RemoveLine(row.GetColumnError(column), code))
        End Sub

        Public Sub AddError(ByVal row As DataRow, ByVal code As EddErrors)
            row.RowError = AddLine(row.RowError, code)
        End Sub

        Public Sub RemoveError(ByVal row As DataRow, ByVal code As EddErrors)
            row.RowError = RemoveLine(row.RowError, code)
        End Sub

        Private Function AddLine(ByVal text As String, ByVal code As EddErrors) As String
            If EddError.Lines(text).Any(Function(l) l.StartsWith(EddError.Tag(code))) Then Return text
            Dim line As String = EddError.Tag(code) & " " & ErrorMessage(code)
            Return If(String.IsNullOrEmpty(text), line, text & Environment.NewLine & line)
        End Function

        Private Function RemoveLine(ByVal text As String, ByVal code As EddErrors) As String
            Return String.Join(Environment.NewLine, EddError.Lines(text).Where(Function(l) Not l.StartsWith(EddError.Tag(code))))
        End Function

    End Class

End Namespace
