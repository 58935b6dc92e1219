' A menu item that pairs a button with a list of drop-down items and tracks which item is selected
' and which one acts as the button. Callers find entries by key through GetDropDownItem. Changes
' to SelectedItem and ButtonItem are announced as property changes so that listeners can react.
' The nested argument types carry the item name, list, selection, button item and click permission
' in named ControlEventArg slots for the three before-click and before-show events.
Imports OblaTec.BW2Browser.Forms
Imports System.Globalization

Namespace Tools

	Public Class DropDownButtonMenuItem
		Inherits MenuItem
		Private m_DropDownItems As MenuItem()
		Private m_SelectedItem As MenuItem
		Private m_ButtonItem As MenuItem
		Private m_EmptyIconKey As String = ""

        Friend Sub New(ByVal Menus As Menus, ByVal Key As String, ByVal Size As Integer, ByVal DropDownItems As MenuItem())
            MyBase.New(Menus, Key, Size)
            m_DropDownItems = DropDownItems
        End Sub

		''' <summary>
		''' The references to the item array and to the selected and button items are dropped before
		''' the base disposes, so this object stops holding them.
		''' </summary>
		Protected Overrides Sub OnDispose()
			m_DropDownItems = Nothing
			m_SelectedItem = Nothing
			m_ButtonItem = Nothing
			MyBase.OnDispose()
		End Sub

		Public Property EmptyIconKey() As String
			Get
				Return m_EmptyIconKey
			End Get
			Set(ByVal value As String)
				m_EmptyIconKey = value
			End Set
		End Property

		Public Property SelectedItem() As MenuItem
			Get
				Return m_SelectedItem
			End Get
			Set(ByVal NewValue As MenuItem)
				' The change is raised on every set, even when the same item is set again.
				m_SelectedItem = NewValue
				RaisePropertyChangedEvent("SelectedItem")
			End Set
		End Property

		Public Property ButtonItem() As MenuItem
			Get
				Return m_ButtonItem
			End Get
			Set(ByVal value As MenuItem)
				m_ButtonItem = value
				RaisePropertyChangedEvent("ButtonItem")
			End Set
		End Property

		Public Property DropDownItems() As MenuItem()
			Get
				Return m_DropDownItems
			End Get
			Set(ByVal Value As MenuItem())
				' Unlike the two properties above, replacing the array raises no change
				' notification.
				m_DropDownItems = Value
			End Set
		End Property

		Public Function GetDropDownItem(Key As String) As MenuItem
			' An upper bound of -1 means an empty array, so a null or empty list goes straight to
			' returning Nothing.
			If m_DropDownItems IsNot Nothing AndAlso m_DropDownItems.GetUpperBound(0) >= 0 Then
				Key = If(Key, "")
				' A Nothing key is treated as empty, and both sides are trimmed and compared
				' ignoring case. So " Save " finds an item keyed "save", and the first match in
				' array order wins.
				Key = Key.Trim.ToLower(CultureInfo.InvariantCulture)
				For i = 0 To m_DropDownItems.GetUpperBound(0)
					' Null entries in the array are skipped.
					Dim mi = m_DropDownItems(i)
					If mi IsNot Nothing AndAlso String.Equals(If(mi.Key, "").Trim(), Key, StringComparison.InvariantCultureIgnoreCase) Then
						Return mi
					End If
				Next
			End If

			Return Nothing
		End Function

		Friend Class ControlEventBase
			Inherits ControlEventArg

			Friend Property MenuItemName() As String
				Get
					Return CType(Me("MenuItemName"), String)
				End Get
				Set(ByVal value As String)
					Me("MenuItemName") = value
				End Set
			End Property

			Friend Property DropDownItems() As MenuItem()
				Get
					Return CType(Me("DropDownItems"), MenuItem())
				End Get
				Set(ByVal value As MenuItem())
					Me("DropDownItems") = value
				End Set
			End Property

			Friend Property SelectedItem() As MenuItem
				Get
					Return CType(Me("SelectedItem"), MenuItem)
				End Get
				Set(ByVal value As MenuItem)
					Me("SelectedItem") = value
				End Set
			End Property

			Friend Property ButtonItem() As MenuItem
				Get
					Return CType(Me("ButtonItem"), MenuItem)
				End Get
				Set(ByVal value As MenuItem)
					Me("ButtonItem") = value
				End Set
			End Property

			Friend Property AllowClick() As Boolean
				Get
					Return CType(Me("AllowClick"), Boolean)
				End Get
				Set(ByVal value As Boolean)
					Me("AllowClick") = value
				End Set
			End Property

			Sub New(ByVal EventName As String)
				MyBase.New(EventName, Nothing)
			End Sub
		End Class

		Friend Class BeforeButtonClick
			Inherits ControlEventBase
			Sub New()
				MyBase.New("BeforeButtonClick")
			End Sub
		End Class

		Friend Class BeforeShowDropdown
			Inherits ControlEventBase
			Sub New()
				MyBase.New("BeforeShowDropdown")
			End Sub
		End Class

		Friend Class BeforeDropDownClick
			Inherits ControlEventBase
			Sub New()
				MyBase.New("BeforeDropDownClick")
			End Sub
		End Class


	End Class
End Namespace
