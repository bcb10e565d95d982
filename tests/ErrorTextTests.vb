''' <summary>
''' Checks that the handler words code 11 itself and returns the base EddCustomHandler text for code
''' 65.
''' </summary>
Public Class ErrorTextTests

    <Fact>
    Public Sub HandlerWordsItsOwnCodesAndLeavesTheRestToTheHost()
        Dim handler As New JALLABEX2Handler
        Assert.Equal("Latitude and Longitude must be within bounds of the region.", handler.ErrorMessage(EddErrors.Err11))
        Assert.Equal(New EddCustomHandler().ErrorMessage(EddErrors.Err65), handler.ErrorMessage(EddErrors.Err65))
    End Sub

End Class
