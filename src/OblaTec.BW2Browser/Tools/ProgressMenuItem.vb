' A progress item that starts disabled. A Percent change raises PercentChanged and a color change
' raises a property change, each only when the value really changes.
Imports OblaTec.BW2Browser.Forms

Namespace Tools

	Public Class ProgressMenuItem
		Inherits MenuItem

		Private m_Percent As Double
		Private m_color As Color = Color.DarkRed

		Friend Delegate Sub PercentChangedEventHandler()
		Friend Event PercentChanged As PercentChangedEventHandler

		Friend Sub New(ByVal Menus As Menus, ByVal Key As String, ByVal Size As Integer)
			MyBase.New(Menus, Key, Size)
			MyBase.Enabled = False
		End Sub

		Public Property Percent() As Double
			Get
				Return m_Percent
			End Get
			Set(ByVal Value As Double)
				If m_Percent <> Value Then
					m_Percent = Value
					RaiseEvent PercentChanged()
				End If
			End Set
		End Property

		Public Overrides Property Enabled() As Boolean
			Get
				Return MyBase.Enabled
			End Get
			Set(ByVal Value As Boolean)
				MyBase.Enabled = Value
			End Set
		End Property

		Public Property Color() As Color
			Get
				Return m_color
			End Get
			Set(ByVal Value As Color)
				' Colors are compared by ARGB value, so a named color and an unnamed one with the
				' same value count as no change.
				If m_color.ToArgb <> Value.ToArgb Then
					m_color = Value
					RaisePropertyChangedEvent("Color")
				End If
			End Set
		End Property
	End Class

End Namespace
