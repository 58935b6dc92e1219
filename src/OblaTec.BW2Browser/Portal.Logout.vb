Partial Public Class Portal

    ''' <summary>
    ''' The session ended on the server: the user is told and the application logs out.
    ''' </summary>
    Private Sub InvokeLogout(ByVal interactive As IInteractive)
        Try
            interactive.ShowInformation(New ShowInformationInfo() With {
                .Message = Application.StartItem.GetCaptionByKey("BW2SessionExpired"),
                .Title = "Prime",
                .IsExclamation = True})
        Finally
            Application.Logout()
        End Try
    End Sub

End Class
