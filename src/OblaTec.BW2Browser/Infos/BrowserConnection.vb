' Declares an empty BrowserConnections class and a BrowserConnection class whose fields hold one
' connection's identifiers, user, send counter, byte totals and key.
Imports OblaTec.BW2Communication

Namespace Infos
    Friend Class BrowserConnections
    End Class
    Friend Class BrowserConnection
        Friend m_Guid As String = ""
        Friend m_UserGuid As String = ""
        Friend m_UserName As String = ""
        Friend m_SendID As Int32 = 0
        Friend m_BytesSent As Int64 = 0
        Friend m_BytesReceived As Int64 = 0
        ''' <summary>
        ''' Starts as an empty array rather than Nothing.
        ''' </summary>
        Friend m_Key() As Byte = {}
    End Class
End Namespace
