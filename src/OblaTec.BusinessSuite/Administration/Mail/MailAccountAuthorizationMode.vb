' Selects basic credentials or Microsoft or Google OAuth2 for mail accounts.
Namespace Administration.Mail
Public Enum MailAccountAuthorizationMode
    Basic
    OAuth2Microsoft
    OAuth2Google
End Enum
End Namespace
