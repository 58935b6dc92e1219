''' <summary>
''' Plain data holder for one action history entry, without behaviour.
''' </summary>
Public Class ActionHistoryInfo
    Public ItemID As Long 'The Opened item ID
    Public Key As String 'The KeyBinding (TabPage) caption / Or the Form Caption (ButtonBar Page)
    Public RefHost As Forms.FormHost
    Public NoOpenID As Boolean
End Class
