Namespace Global.OblaTec.BW2Browser.Communication
''' <summary>
''' Settings shared by the connections to the portal server.
''' </summary>
Public NotInheritable Class Connection
    ''' <summary>
    ''' Size of the chunks in which request and reply bodies are copied.
    ''' </summary>
    Public Const BufferSize As Integer = 65536

    Private Sub New()
    End Sub
End Class
End Namespace
