Option Explicit On
Option Strict On

#Region "  Imports"
#End Region

Namespace Forms

	''' --------------------------------------------------------------------------------
	''' <summary>
	''' Inactive Form Effect
	''' </summary>
	''' --------------------------------------------------------------------------------
	Friend Class InactiveFormEffect
		Inherits Form

#Region "  Delegates"
#End Region

#Region "  Events"
#End Region

#Region "  Constants"
#End Region

#Region "  Private Members"

		''' <summary>
		''' The covered window; it supplies region, opacity and skin, and receives the forwarded
		''' click.
		''' </summary>
		Private m_Form As WindowsForm
		Private m_CanGetFocus As Boolean = True

#End Region

#Region "  Constructors"

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Initializes a new instance of the <see cref="InactiveFormEffect"/> class.
		''' </summary>
		''' <param name="form">The form.</param>
		''' -----------------------------------------------------------------------------
		Public Sub New(ByVal form As WindowsForm)
			' The form must not be Nothing, since its Region and OpacityEffect are read right
			' away.
			m_Form = form

			Me.Name = "BW2InactiveEffect"
			Me.Text = "BW2InactiveEffect"
			Me.Region = m_Form.Region
			Me.ShowInTaskbar = False
			Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
			Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
			Me.Opacity = m_Form.OpacityEffect
		End Sub

#End Region

#Region "  Protected Properties"

		''' <summary>
		''' Showing the overlay must not steal activation from the window it covers.
		''' </summary>
		Protected Overrides ReadOnly Property ShowWithoutActivation() As Boolean
			Get
				Return True
			End Get
		End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Gets the create parameters.
		''' </summary>
		''' <value>
		''' The create parameters.
		''' </value>
		''' -----------------------------------------------------------------------------
		Protected Overrides ReadOnly Property CreateParams() As CreateParams
			Get

				' Add the tool window extended style
				Dim cp As CreateParams = MyBase.CreateParams
				cp.Style = 48
				cp.ExStyle = cp.ExStyle Or 128
				Return cp

			End Get
		End Property

#End Region

#Region "  Protected Methods"

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Called when [paint background].
		''' </summary>
		''' <param name="e">The <see cref="PaintEventArgs" /> instance containing the event data.</param>
		''' -----------------------------------------------------------------------------
		Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
			m_Form.Skin.FormSkin.DrawInactiveFormEffect(e.Graphics, e.ClipRectangle)
		End Sub

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Raises the MouseDown event.
		''' </summary>
		''' <param name="e">The <see cref="MouseEventArgs" /> instance containing the event data.</param>
		''' -----------------------------------------------------------------------------
		Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
			If m_Form IsNot Nothing Then
				' A MessageBox always takes the click, even when CanGetFocus is False.
				If m_CanGetFocus OrElse TypeOf (m_Form) Is MessageBox Then

					' Hidden first so the overlay no longer covers the form when it is focused and
					' the press is replayed.
					Me.Hide()
					' - Setting focus back to the original form will always leave the
					'          application in a stable place.  This was not working unless the user
					'          clicked on the form.  Here we want to return focus back to the form.
					m_Form.Focus()

					Dim childCtrl As System.Windows.Forms.Control = Nothing

					Dim message As Integer
					Dim wParam As IntPtr
					Dim lParam As IntPtr

					' A hit-test result of 1 is handled as the client area; any other value is
					' forwarded as a non-client press.
					If m_Form.NonClientAreaHitTest(e.Location) = 1 Then

						If TypeOf (m_Form) Is BW2Form Then

							Dim f As BW2Form = CType(m_Form, BW2Form)
							Dim pad As Padding = m_Form.Skin.FormSkin.Border
							' Removes the border and the skin's top offset for this window state.
							' Example: border 4/4, offset 30, click (100, 50) becomes (96, 16).
							Dim mousePosition As Point = New Point(e.X - pad.Left, e.Y - pad.Top - m_Form.Skin.FormSkin(m_Form.IsMainForm, m_Form.WindowState))
							If f.MainHost.Containers IsNot Nothing Then
								' Containers take priority; without them, the first child
								' control's tree is searched.
								childCtrl = GetControl(f.MainHost.Containers, f.MainHost.Containers.Count, mousePosition)
							Else
								If m_Form.Controls.Count > 0 Then
									childCtrl = GetControl(m_Form.Controls(0), mousePosition, m_Form.Controls(0))
								End If
							End If
						Else
							childCtrl = m_Form.GetChildAtPoint(e.Location, GetChildAtPointSkip.None)
						End If

						' When no control is found, nothing is sent.
						If childCtrl IsNot Nothing Then
							' The overlay point plus the form's Left and Top is used as a screen
							' point, then mapped into the target's client coordinates.
							Dim childCoords As Point = childCtrl.PointToClient(New Point(e.X + m_Form.Left, e.Y + m_Form.Top))
							message = NativeMethods.WM_LBUTTONDOWN
							wParam = New IntPtr(0)
							lParam = CType(NativeMethods.MakeLong(childCoords.X, childCoords.Y), IntPtr)
						End If
					Else
						' click on a title bar or border
						childCtrl = CType(m_Form, System.Windows.Forms.Control)
						message = NativeMethods.WM_NCLBUTTONDOWN
						' The hit-test code lets the form treat the press as a caption, border or
						' button action.
						wParam = New IntPtr(m_Form.NonClientAreaHitTest(e.Location))
						' The non-client press carries its point relative to the form's location
						' rather than a child's client area.
						lParam = CType(NativeMethods.MakeLong((childCtrl.Location.X + e.X), (childCtrl.Location.Y + e.Y)), IntPtr)
					End If

					If childCtrl IsNot Nothing Then NativeMethods.SendMessage(childCtrl.Handle, message, wParam, lParam)
				End If
			End If
		End Sub

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Gets the control.
		''' </summary>
		''' <param name="containers">The containers.</param>
		''' <param name="count">The count.</param>
		''' <param name="mousePosition">The mouse position.</param>
		''' -----------------------------------------------------------------------------
		Private Function GetControl(ByVal containers As Containers, ByVal count As Integer, ByVal mousePosition As Point) As System.Windows.Forms.Control
			' Returns the first container Box whose bounds hold the point. Returns Nothing when
			' none match or count is 0.
			Dim found As System.Windows.Forms.Control = Nothing
			For i As Integer = 0 To count - 1
				If containers.Item(i).Box.Bounds.Contains(mousePosition) Then
					found = containers.Item(i).Box
					Exit For
				End If
			Next
			Return found
		End Function

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Gets the control.
		''' </summary>
		''' <param name="ctrl">The control.</param>
		''' <param name="mousePos">The mouse position.</param>
		''' <param name="foundControl">The found control.</param>
		''' -----------------------------------------------------------------------------
		Private Function GetControl(ByVal ctrl As System.Windows.Forms.Control, ByVal mousePos As Point, ByVal foundControl As System.Windows.Forms.Control) As System.Windows.Forms.Control
			' Recurses while ctrl holds the point. Later children override earlier ones, and
			' foundControl is kept when nothing deeper matches.
			Dim found As System.Windows.Forms.Control = Nothing

			If ctrl.Bounds.Contains(mousePos) AndAlso ctrl.Controls.Count = 0 Then
				found = ctrl
			Else
				found = foundControl
			End If

			For i As Integer = 0 To ctrl.Controls.Count - 1
				If ctrl.Bounds.Contains(mousePos) Then
					found = ctrl
					Dim subCtrl As System.Windows.Forms.Control = GetControl(ctrl.Controls(i), mousePos, found)
					If subCtrl IsNot Nothing Then found = subCtrl
				End If
			Next

			Return found
		End Function

#End Region

#Region "  Friend Properties"

		''' <summary>
		''' When False, clicks on the overlay do nothing unless the covered form is a MessageBox.
		''' </summary>
		Friend Property CanGetFocus() As Boolean
			Get
				Return m_CanGetFocus
			End Get
			Set(ByVal Value As Boolean)
				If m_CanGetFocus <> Value Then m_CanGetFocus = Value
			End Set
		End Property

#End Region

#Region "  Private Methods"

#End Region

#Region "  Public Methods"

		''' --------------------------------------------------------------------------------
		''' <summary>
		''' WndProc
		''' </summary>
		''' --------------------------------------------------------------------------------
		Protected Overrides Sub WndProc(ByRef m As Message)
			Select Case m.Msg
				Case NativeMethods.WM_MOUSEACTIVATE
					m.Result = New System.IntPtr(NativeMethods.MA_NOACTIVATE)

				Case Else
					MyBase.WndProc(m)
			End Select
		End Sub


#End Region

	End Class
End Namespace
