''' <summary>
''' Spell checking as the browser does it: Word started late bound (here the Office stand-in).
''' </summary>
Public Class SpellCheckerTests

    Shared Sub New()
        Dim unused As Type = GetType(OfficeStandIn.Word.Application)
    End Sub

    <Fact>
    Public Sub SpellCheck_WithTheStandIn_GivesTheTextBack()
        Assert.Equal("Helo world", OblaTec.BW2Browser.Tools.OfficeIntegration.SpellChecker.SpellCheckBlocking("Helo world", -1))
    End Sub

End Class
