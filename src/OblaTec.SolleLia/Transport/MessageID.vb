' Names the one-byte identifiers of transport message kinds; the Byte base keeps every value
' within a single byte.
Namespace Global.OblaTec.BW2Global
Namespace Transport
Public Enum MessageID As Byte
    LoginMessageID = 1
    LogoutMessageID = 2
    ServerEventMessageID = 5
    DownloadMessageID = 6
    ServerRPCID = 7
    BatchMessageID = 10
    DBScriptMessageID = 20
    DBScriptMessageCompressResponseID = 21
    LicenseMessageID = 30
    AuthenticateMessageID = 40
    ReguestChallenge = 50
End Enum
End Namespace
End Namespace
