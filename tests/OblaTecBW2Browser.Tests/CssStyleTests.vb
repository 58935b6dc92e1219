Imports OblaTec.BW2Browser.Tools

Public Class CssStyleTests

    <Fact>
    Public Sub AFontSizeKeyword_KeepsTheRestOfTheStyleSheet()
        LoggedInPortal.Portal()
        ' The keyword medium must not stop parsing, because both later rules still need their
        ' colours.
        Dim css As New CssStyle("p{ font-size: medium; color: red; } p.note{ color: blue; }")
        Assert.Equal(Color.Red.ToArgb(), css("p").Color.ToArgb())
        Assert.Equal(Color.Blue.ToArgb(), css("p.note").Color.ToArgb())
    End Sub

End Class
