' Logout request to the server: only the message id byte is sent, with no body and no reply
' parsing.
Imports OblaTec.BW2Global.Transport

Namespace Messages
Class LogoutMessage
    Inherits Message

    Public Sub New(ByVal portal As Portal)
        MyBase.New(MessageID.LogoutMessageID, portal)
    End Sub

    Protected Overrides Sub OnRequest(ByVal writer As System.IO.BinaryWriter)
        ' no content
    End Sub
End Class
End Namespace
