' Stand-in for the host program's library: the shared result checks and text helpers.
Namespace SyreRa.EDP.Checks

    ''' <summary>
    ''' Checks on result columns that several formats share.
    ''' </summary>
    Public Class Result

        Private ReadOnly _handler As EddCustomHandler

        Public Sub New(ByVal handler As EddCustomHandler)
            _handler = handler
        End Sub

        ''' <summary>
        ''' Each letter of the value must be a qualifier in the package's rt_qualifier.
        ''' </summary>
        Public Sub VerifyQualifiers(ByVal e As DataColumnChangeEventArgs)
            Dim qualifiers As DataTable = CType(e.Row.Table.DataSet, EddFormatDefinition).package.Tables("rt_qualifier")
            If e.Row(e.Column).ToString.Where(Function(c) Char.IsLetter(c)).Any(Function(c) Not qualifiers.Rows.Cast(Of DataRow).Any(Function(q) q("qualifier").ToString = c)) Then
                _handler.AddError(e.Row, e.Column, EddErrors.InvalidQualifier)
            Else
                _handler.RemoveError(e.Row, e.Column, EddErrors.InvalidQualifier)
            End If
        End Sub

    End Class

End Namespace

Namespace SyreRa.EDP.Utilities

    Public Class [String]

        ''' <summary>
        ''' The value's text in upper case; an empty text for Nothing or DBNull.
        ''' </summary>
        Public Shared Function ToUpper(ByVal value As Object) As System.String
            Return Convert.ToString(value).ToUpper()
        End Function

    End Class

End Namespace
