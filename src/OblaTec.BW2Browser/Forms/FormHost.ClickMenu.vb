Namespace Forms

    Partial Public Class FormHost

        ''' <summary>
        ''' Clicks the item menu entry menuName (as if the user had chosen it). With returnFocus the
        ''' control that had the focus before gets it back afterwards, if it still exists.
        ''' </summary>
        Private Sub ClickMenu(ByVal menuName As String, ByVal returnFocus As Boolean)
            If BusinessItem Is Nothing Then Return
            Dim menus As Tools.Menus = BusinessItem.Menus
            If menus Is Nothing Then Return
            Dim focused As Control = FormHost.FocusControl
            Dim key As String = Nothing
            If menus.KeyExists(menuName) Then
                key = menuName
            ElseIf menus.KeyExists("Item." & menuName) Then
                key = "Item." & menuName
            End If
            If key Is Nothing Then Return
            Dim mi As Tools.MenuItem = menus(key)
            If Not mi.Enabled Then Return
            mi.Click()
            If returnFocus AndAlso focused IsNot Nothing AndAlso Not focused.Disposed Then
                focused.SetFocus()
            End If
        End Sub

    End Class

End Namespace
