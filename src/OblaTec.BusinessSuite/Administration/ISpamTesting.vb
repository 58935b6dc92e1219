' Classifies an e-mail from its sender, user, subject, body and headers.
Namespace Administration
Public Interface ISpamTesting
    Function IsSpam(ByVal emailFrom As String, ByVal userID As Long, ByVal subject As String, ByVal body As String, ByVal header As String) As SpamTesting.SpamResult
End Interface
End Namespace
