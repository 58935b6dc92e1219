' A menu item that holds a selected date, plus public event argument types for its dropdown and
' click events. As with the color picker, the arguments keep their values in named ControlEventArg
' slots, and the three subclasses only choose the event name.
Imports OblaTec.BW2Browser.Forms

Namespace Tools

	Public Class DatePickerMenuItem
		Inherits MenuItem

		Friend Sub New(ByVal Menus As Menus, ByVal Key As String, ByVal Size As Integer)
			MyBase.New(Menus, Key, Size)
		End Sub

		Private m_SelectedDate As DateTime
		Public Property SelectedDate() As DateTime
			Get
				Return m_SelectedDate
			End Get
			Set(ByVal NewValue As DateTime)
				' This is a plain store and raises no change event, unlike the drop-down button's
				' selection.
				m_SelectedDate = NewValue
			End Set
		End Property

		Public Class ControlEventBase
			Inherits ControlEventArg

			Public Property MenuItemName() As String
				Get
					Return CStr(Me("MenuItemName"))
				End Get
				Set(ByVal value As String)
					Me("MenuItemName") = value
				End Set
			End Property

			Public Property SelectedDate() As Date
				Get
					' The date uses the same "SelectedItem" slot name as the color picker, and
					' CDate turns a Nothing slot into the default Date value.
					Return CDate(Me("SelectedItem"))
				End Get
				Set(ByVal value As Date)
					Me("SelectedItem") = value
				End Set
			End Property

			Public Property AllowClick() As Boolean
				Get
					' An unset slot reads as False through CBool.
					Return CBool(Me("AllowClick"))
				End Get
				Set(ByVal value As Boolean)
					Me("AllowClick") = value
				End Set
			End Property

			Public Sub New(ByVal EventName As String)
				MyBase.New(EventName, Nothing)
			End Sub
		End Class

		Public Class BeforeShowDropdown
			Inherits ControlEventBase
			Public Sub New()
				MyBase.New("BeforeShowDropdown")
			End Sub
		End Class

		Public Class BeforeClick
			Inherits ControlEventBase
			Public Sub New()
				MyBase.New("BeforeClick")
			End Sub
		End Class

		Public Class AfterClick
			Inherits ControlEventBase
			Public Sub New()
				MyBase.New("AfterClick")
			End Sub
		End Class


	End Class
End Namespace
