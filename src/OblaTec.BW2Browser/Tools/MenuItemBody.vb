' The drawing and input body behind a MenuItem, which keeps the item's size, position and
' orientation, draws through overridable hooks and turns mouse input into item actions. Refresh
' records where the body was drawn, and MouseDown uses that position to give subclasses local
' coordinates. Item property and picture changes go to overridable hooks, and errors from drawing,
' disposing and property handling are logged rather than thrown.
Imports OblaTec.BW2Browser.Forms
Imports Nortavex.Diagnostics.Extensions

Namespace Tools
	Friend Class MenuItemBody
		Implements IDisposable
		Private WithEvents m_Item As MenuItem
		Friend m_Vertical As Boolean = False
		Friend m_Size As Size
		Friend m_Position As Point
		Dim m_Skin As Skin.ISkin = BW2Browser.Skin.BW2Skin.Instance

		Private Shared ReadOnly controlsTrace As New TraceSource("Client.Controls")

		Public ReadOnly Property Skin As Skin.ISkin
			Get
				Return m_Skin
			End Get
		End Property

		Friend Sub New(ByVal Item As MenuItem)
			m_Item = Item
		End Sub

		Friend Sub Dispose() Implements IDisposable.Dispose
			' Errors from a subclass's OnDispose are logged, and a failure while logging is
			' swallowed, so the references below are cleared either way.
			Try
				OnDispose()
			Catch ex As Exception
				Try
					controlsTrace.Error1(ex, "Failed to dispose MenuItemBody")
				Catch
				End Try
			End Try
			m_Item = Nothing
            m_Skin = Nothing
		End Sub

		Protected Overridable Sub OnDispose()
		End Sub

		Friend Sub Refresh(ByVal Draw As Drawing, ByVal Pos As Point, ByVal Hover As Boolean, ByVal Pressing As Boolean, ByVal Pressed As Boolean)
			Dim g = Draw.GetGraphics() : If g Is Nothing Then Return
			' Translating the graphics lets OnRefresh draw from (0,0). The transform is reset
			' after the Try so that a failed draw does not shift later drawing.
			g.TranslateTransform(Pos.X, Pos.Y)
			m_Position = Pos
			Try
				' A missing or disabled item is drawn without hover or press states.
				If Item Is Nothing OrElse Item.Enabled = False Then Hover = False : Pressing = False : Pressed = False
				OnRefresh(Draw, Hover, Pressing, Pressed)
			Catch ex As Exception
				controlsTrace.Error1(ex, "Failed to refresh MenuItemBody")
			End Try
			g.ResetTransform()
		End Sub

		Protected Overridable Sub OnRefresh(ByVal Draw As Drawing, ByVal Hover As Boolean, ByVal Pressing As Boolean, ByVal Pressed As Boolean)
			Draw.Brush = Brushes.Green
			Draw.FillRectangle(New Point(), Size)
		End Sub

		Protected Sub Click(ByVal Button As System.Windows.Forms.MouseButtons)
			If Item.Enabled Then
				' The click runs inside the interactive wrapper from the menus' control data
				' provider, with this body passed along.
				Item.Menus.m_ControlDataProvider.GetInteractive(Of IInteractive)().ExecuteAsInteractive(Sub(i) Item.Click(Button), Me)
			End If
		End Sub

		Protected Sub AdditionalButtonClicked()
			If Item.Enabled Then
				Item.ClickAdditionalButton()
			End If
		End Sub

		Protected Sub AutoComplete(ev As ControlEventArg)
			If Item.Enabled Then
				Item.AutoComplete(ev)
			End If
		End Sub

		Friend Sub MouseDown(ByVal x As Integer, ByVal y As Integer, ByVal Button As System.Windows.Forms.MouseButtons)
			If m_Item.Enabled Then
				' Coordinates are made local using the position from the last Refresh, so a body
				' drawn at (40,5) and clicked at (52,9) gets (12,4).
				OnMouseDown(x - m_Position.X, y - m_Position.Y, Button)
			End If
		End Sub

		Protected Overridable Sub OnMouseDown(ByVal x As Integer, ByVal y As Integer, ByVal Button As System.Windows.Forms.MouseButtons)
		End Sub

		Friend Sub RaiseOnDropDownClicked(ByVal sender As DropDown, ByVal value As Object)
			OnDropDownClicked(sender, value)
		End Sub

		Protected Overridable Sub OnDropDownClicked(ByVal sender As DropDown, ByVal value As Object)

		End Sub

		Protected ReadOnly Property Vertical() As Boolean
			Get
				Return m_Vertical
			End Get
		End Property

		Public ReadOnly Property Item As MenuItem
			Get
				Return m_Item
			End Get
		End Property

		Public ReadOnly Property Position() As Point
			Get
				Return m_Position
			End Get
		End Property

		Public Property Size() As Size
			Get
				Return m_Size
			End Get
			Set(ByVal Value As Size)
				m_Size = Value
                ' The stored size is scaled by the skin zoom, so 20 by 10 at zoom 1.5 becomes 30
                ' by 15. OnSetSize writes m_Size directly and skips this scaling.
                m_Size = New Size(CInt(m_Size.Width * Skin.ControlSkin.Zoom), CInt(m_Size.Height * Skin.ControlSkin.Zoom))
			End Set
		End Property

		Protected ReadOnly Property PictureKey() As String
			Get
				If Item IsNot Nothing AndAlso Item.PictureID <> "" Then
					Try
						Return Item.PictureID
					Catch
					End Try
				End If
				Return Nothing
			End Get
		End Property

		Public Overridable Function AllowButtonPressed(ByVal button As System.Windows.Forms.MouseButtons) As Boolean
			If Item Is Nothing Then Return False
			' Disabled buttons are masked out and what remains must be exactly the left button, so
			' left plus right fails unless right is in the mask.
			Return ((button And Not Item.DisableButtonMask) = MouseButtons.Left)
		End Function


		Friend Sub SetSize(ByVal Draw As Drawing, ByVal MaxSize As Size)
			OnSetSize(Draw, MaxSize)
		End Sub

		Protected Overridable Sub OnSetSize(ByVal Draw As Drawing, ByVal MaxSize As Size)
			If m_Vertical = False Then
				m_Size = New Size(30, 10)
			Else
				m_Size = New Size(10, 30)
			End If
		End Sub

		Private Sub m_Item_PropertyChanged(ByVal sender As MenuItem, ByVal PropertyName As String) Handles m_Item.PropertyChanged
			Try
				OnItemPropertyChanged(PropertyName)
			Catch ex As Exception
				controlsTrace.Error1(ex, "Failed to handle MenuItem_PropertyChanged")
			End Try
		End Sub

		Protected Overridable Sub OnItemPropertyChanged(ByVal PropertyName As String)
		End Sub

		Private Sub m_Item_PictureIDChanged(ByVal sender As MenuItem) Handles m_Item.PictureIDChanged
			OnPictureIDChanged()
		End Sub

		Protected Overridable Sub OnPictureIDChanged()
		End Sub

	End Class
End Namespace
