' Adds password-change entries to the row context menus of two user grids and dispatches their
' clicks. Both menu items are registered in OnCreate. Each context-menu request on TGAllUsers or
' TGWebUsers gives that grid a fresh menu bar holding only its own item. A ChangePassword click
' opens the password dialog for the row selected in TGAllUsers.
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools

Namespace Administration
  Public Class AdministrationSecurity
    Inherits BusinessSuiteBase

    Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' The items are registered here so that the later Menus(key) lookups in OnControlEvent and
    ''' OnMenuItemClick find them.
    ''' </summary>
    Protected Overrides Sub OnCreate()
      Menus.Add("ChangePassword", "ChangePassword", "security_keys")
      Menus.Add("ChangeWebPassword", "ChangeWebPassword", "security_keys")

      MyBase.OnCreate()
    End Sub

    Protected Overrides Sub OnControlEvent(sender As OblaTec.BW2Browser.Forms.Control, e As OblaTec.BW2Browser.Forms.ControlEventArg)
      Select Case sender.Name
        Case "TGAllUsers"
          Select Case e.Name
            Case "OnShowContextMenu"
              ' A new MenuBar is assigned on every request, so items from an earlier showing never
              ' pile up in the grid's menu.
              DirectCast(sender, OblaTec.BW2Browser.Controls.TreeGrid).RowContextMenu = New MenuBar()
              DirectCast(sender, OblaTec.BW2Browser.Controls.TreeGrid).RowContextMenu.Add(Menus("ChangePassword"))
          End Select
        Case "TGWebUsers"
          Select Case e.Name
            Case "OnShowContextMenu"
              DirectCast(sender, OblaTec.BW2Browser.Controls.TreeGrid).RowContextMenu = New MenuBar()
              DirectCast(sender, OblaTec.BW2Browser.Controls.TreeGrid).RowContextMenu.Add(Menus("ChangeWebPassword"))
          End Select
      End Select

      MyBase.OnControlEvent(sender, e)
    End Sub

    Protected Overrides Sub OnMenuItemClick(Key As String, button As System.Windows.Forms.MouseButtons)
      Select Case Key
        Case "ChangePassword"
          Portal.User.ChangePasswordDialog(DirectCast(Host.Control("TGAllUsers"),OblaTec.BW2Browser.Controls.TreeGrid).SelectedItemID)
        Case "ChangeWebPassword"
          Throw New NotImplementedException("Web passwords are not supported")
      End Select

    End Sub
  End Class
End Namespace
