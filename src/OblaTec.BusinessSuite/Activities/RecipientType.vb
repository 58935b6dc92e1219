' Distinguishes e-mail To, Cc and Bcc recipients from SMS recipients.
Namespace Activities
    Public Enum RecipientType
        EmailTo
        EmailCc
        EmailBcc
        Sms
    End Enum
End Namespace
