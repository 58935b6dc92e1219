''' <summary>
''' An e-mail template carries each external input action link as a placeholder holding the
''' action's ID; sending reads the IDs back (ExternalInputAction.ConvertToTemplateString /
''' FindInTemplate).
''' </summary>
Public Class ExternalInputActionTemplateTests

    <Fact>
    Public Sub TemplateGivesBackTheActionsItsLinksName()
        Dim template As String = "<p>Confirm: " & ExternalInputAction.ConvertToTemplateString(42) & "</p><p>Decline: " &
            ExternalInputAction.ConvertToTemplateString(7) & "</p>"
        Assert.Equal(New Long() {42, 7}, ExternalInputAction.FindInTemplate(template).ToArray())
    End Sub

    <Fact>
    Public Sub BrokenPlaceholdersAreSkippedAndNoPlaceholderGivesNothing()
        Assert.Equal(New Long() {5}, ExternalInputAction.FindInTemplate("[{ExternalInputActionParams(x)}] [{ExternalInputActionParams(5)}] [{ExternalInputActionParams(").ToArray())
        Assert.Null(ExternalInputAction.FindInTemplate("<p>no link</p>"))
    End Sub
End Class
