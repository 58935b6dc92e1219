' Tests ReplaceInTags on HTML with plain text following its final tag.
Imports OblaTec.BW2Browser.Tools

Public Class HtmlHelperTests

    <Fact>
    Public Sub ReplaceInTags_KeepsTheTextAfterTheLastTag()
        ' Only the tag's URL changes, and the trailing " tail" must survive.
        Assert.Equal("<a href=""https://x"">link</a> tail", HtmlHelper.ReplaceInTags("<a href=""http://x"">link</a> tail", "http://", "https://"))
    End Sub

End Class
