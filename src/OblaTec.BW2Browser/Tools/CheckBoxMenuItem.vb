' A menu item that flips its checked state on every click and, in CheckBox style, shows that state
' through PictureID, while Button style changes only the state. The constructor stores the style
' before it applies the picture and the initial state, and the Checked override keeps the picture
' in step with later changes.
Namespace Tools

	Public Class CheckBoxMenuItem
		Inherits MenuItem

		Public Sub New(ByVal Menus As Menus, ByVal Key As String, ByVal isChecked As Boolean, ByVal newStyle As CheckBoxStyle)
			MyBase.New(Menus, Key, 0)
			m_Style = newStyle
			' ApplyStyle is called directly here because the Checked setter below skips it when
			' the new value equals the current one.
			ApplyStyle(isChecked)
			Me.Checked = isChecked
		End Sub

		Private Sub ApplyStyle(isChecked As Boolean)
			Select Case m_Style
				Case CheckBoxStyle.CheckBox
					' The picture key is the Boolean text, so True gives "True" and False gives
					' "False".
					PictureID = CStr(isChecked)
			End Select
		End Sub

		Private Sub CheckBoxMenuItem_OnClick(sender As MenuItem, Button As Windows.Forms.MouseButtons) Handles Me.OnClick
			Me.Checked = Not Me.Checked
		End Sub

		Public Overrides Property Checked() As Boolean
			Get
				Return MyBase.Checked
			End Get
			Set(ByVal Value As Boolean)
				If Checked <> Value Then
					ApplyStyle(Value)
					MyBase.Checked = Value
				End If
			End Set
		End Property

		Private m_Style As CheckBoxStyle

		Public ReadOnly Property Style() As CheckBoxStyle
			Get
				Return m_Style
			End Get
		End Property

		Public Enum CheckBoxStyle
			CheckBox = 0
			Button = 2
		End Enum

		Friend Class AdditionalButtonClick
			Inherits Forms.ControlEventArg

			Private m_MenuItemName As String
			Private m_ButtonClicked As System.Windows.Forms.MouseButtons

			Public Sub New(ByVal itemName As String, ByVal clickedButton As System.Windows.Forms.MouseButtons)
				MyBase.New("AdditionalButtonClick", Nothing)
				m_MenuItemName = itemName
				m_ButtonClicked = clickedButton
			End Sub

			Public ReadOnly Property MenuItemName() As String
				Get
					Return m_MenuItemName
				End Get
			End Property

			Public ReadOnly Property ButtonClicked() As System.Windows.Forms.MouseButtons
				Get
					Return m_ButtonClicked
				End Get
			End Property
		End Class
	End Class
End Namespace
