Namespace Forms
    Partial Public Class Control

        ' The delegates of the control's events, in the form the control raises them.
        Public Delegate Sub MoveEventHandler(ByVal sender As Control, ByRef Position As System.Drawing.Point, ByRef Size As System.Drawing.Size)
        Public Delegate Sub HideEventHandler(ByVal sender As Control)
        Public Delegate Sub PropertyChangedEventHandler(ByVal sender As Control, ByVal PropertyName As String)
        Public Delegate Sub GotFocusEventHandler(ByVal sender As Control)
        Public Delegate Sub LostFocusEventHandler(ByVal sender As Control)
        ''' <summary>
        ''' LastActive is the control that was active before this one.
        ''' </summary>
        Public Delegate Sub ActivateEventHandler(ByVal sender As Control, ByVal LastActive As Control)
        ''' <summary>
        ''' NextActive is the control that becomes active next.
        ''' </summary>
        Public Delegate Sub DeActivateEventHandler(ByVal sender As Control, ByVal NextActive As Control)
        Public Delegate Sub IgnoreDeActivateEventHandler(ByVal sender As Control, ByVal NextActive As Control)
        Public Delegate Sub OnRefreshControlEventHandler(ByVal sender As Control, ByVal Draw As Drawing, ByVal Level As RefreshControlLevel)

    End Class
End Namespace
