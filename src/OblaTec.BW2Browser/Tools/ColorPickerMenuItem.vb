' A menu item that holds a selected color, plus event argument types for its dropdown and click
' events. The argument types keep their values in the base ControlEventArg's keyed storage, so
' each property reads and writes a named slot. The three subclasses differ only in the event name
' they pass up.
Imports OblaTec.BW2Browser.Forms

Namespace Tools

	Public Class ColorPickerMenuItem
		Inherits MenuItem

		Friend Sub New(ByVal Menus As Menus, ByVal Key As String, ByVal Size As Integer)
			MyBase.New(Menus, Key, Size)
		End Sub

		Private m_SelectedColor As Color

		Public Property SelectedColor() As Color
			Get
				Return m_SelectedColor
			End Get
			Set(ByVal NewValue As Color)
				m_SelectedColor = NewValue
			End Set
		End Property

		Friend Class ControlEventBase
			Inherits ControlEventArg

			Friend Property MenuItemName() As String
				Get
					Return CStr(Me("MenuItemName"))
				End Get
				Set(ByVal value As String)
					Me("MenuItemName") = value
				End Set
			End Property

			Friend Property SelectedColor() As Color
				Get
					' The color lives in the "SelectedItem" slot, and when that slot gives Nothing
					' the getter returns the default Color, which is Color.Empty.
					Dim o = Me("SelectedItem")
					If o Is Nothing Then Return Nothing
					Return DirectCast(o, Color)
				End Get
				Set(ByVal value As Color)
					Me("SelectedItem") = value
				End Set
			End Property

			Friend Property AllowClick() As Boolean
				Get
					' CBool turns a missing value into False.
					Return CBool(Me("AllowClick"))
				End Get
				Set(ByVal value As Boolean)
					Me("AllowClick") = value
				End Set
			End Property

			Sub New(ByVal EventName As String)
				MyBase.New(EventName, Nothing)
			End Sub
		End Class

		Friend Class BeforeShowDropdown
			Inherits ControlEventBase
			Sub New()
				MyBase.New("BeforeShowDropdown")
			End Sub
		End Class

		Friend Class BeforeClick
			Inherits ControlEventBase
			Sub New()
				MyBase.New("BeforeClick")
			End Sub
		End Class

		Friend Class AfterClick
			Inherits ControlEventBase
			Sub New()
				MyBase.New("AfterClick")
			End Sub
		End Class

	End Class
End Namespace
