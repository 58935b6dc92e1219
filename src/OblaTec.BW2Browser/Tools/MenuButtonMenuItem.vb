' A menu item created with size 0 that stores an AdjustToMaxWidth flag, on by default, without
' raising a change event.
Imports OblaTec.BW2Browser.Forms

Namespace Tools
	Public Class MenuButtonMenuItem
		Inherits MenuItem

		Private m_AdjustToMaxWidth As Boolean = True

		Friend Sub New(ByVal Menus As Menus, ByVal Key As String)
			MyBase.New(Menus, Key, 0)
		End Sub

		Public Property AdjustToMaxWidth As Boolean
			Get
				Return m_AdjustToMaxWidth
			End Get
			Set(value As Boolean)
				m_AdjustToMaxWidth = value
			End Set
		End Property
	End Class

End Namespace
