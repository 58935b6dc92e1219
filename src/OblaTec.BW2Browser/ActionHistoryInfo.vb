''' <summary>
''' Plain data holder for one action history entry, without behaviour.
''' </summary>
Public Class ActionHistoryInfo
    Public ItemID As Long 'The Opened item ID
    Public Key As String 'The KeyBinding (TabPage) caption / Or the Form Caption (ButtonBar Page)
    Public RefHost As Forms.FormHost
    Public NoOpenID As Boolean

    ''' <summary>
    ''' Adds the entry to the action history of RefHost (an event handler, so the application can
    ''' run it on its UI thread). The text is the translation of Key; the entry opens ItemID
    ''' unless NoOpenID is set. A missing or disposed host adds nothing.
    ''' </summary>
    Public Sub Invoke(ByVal sender As Object, ByVal e As EventArgs)
        If RefHost Is Nothing OrElse RefHost.Disposed Then Return
        RefHost.AddHistoryEntry(Key, RefHost.GetCaptionByKey(Key), "msgbox1", If(NoOpenID, 0L, ItemID))
    End Sub
End Class
