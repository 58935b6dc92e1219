' Hosts a native Windows Forms control inside a custom-drawn form control, keeping the native
' control's bounds, enabled state, colors and focus in step with the wrapper. Lifecycle hooks
' (appear, disappear, move, resize, edit mode, dispose) all funnel into ResizeControl and
' CheckState, which place the inner control below an optional toolbar and beside an optional
' caption. Subclasses supply the inner control through SetInnerControl and fill menus and the
' toolbar through the overridable OnConfigure hooks. A per-key dictionary decides which toolbar
' items are shown, with "all" as a fallback key.
Imports System.Windows.Forms
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global.Tools

Namespace Controls
Public MustInherit Class WindowsWrapperControl
	Inherits Forms.Control

	Sub New(c As Forms.ControlContainer)
		MyBase.New(c)

		HandleTab = False

		' The disabled color is the "Onlay" style color blended toward the container background;
		' all three colors are read once here, so later style changes do not reach them.
		m_DisabledColor = Forms.ColorAndStyle.Blend(Application.CurrentStyle.Colors.GetColor("Onlay"), Container.Backcolor, 180)
		m_FocusColor = Application.CurrentStyle.Colors.GetColor("Focus")
		m_NormalColor = Application.CurrentStyle.Colors.GetColor("Onlay")
	End Sub

	Protected Overrides Sub OnInit()
		ConfigureMenuItems()
		ConfigureToolBar()
	End Sub

	Protected Overrides Sub OnDispose()
		Try
			If m_Control IsNot Nothing Then
				' The native control is taken out of the container's box list before its disposal
				' is deferred, so the container no longer positions or shows it while disposal is
				' pending.
				Container.RemoveBox(m_Control)

				Application.CurrentInstance.DisposeControlLater(m_Control)

				m_Control = Nothing
			End If
		Finally
			' Finally makes sure the base disposal runs even if removing or scheduling the inner
			' control throws.
			MyBase.OnDispose()
		End Try
	End Sub

	Protected Overrides Sub OnAppear(FirstTime As Boolean)
		ConfigureToolBar()

		If m_Control IsNot Nothing Then
			m_Control.Visible = (Protection <> 0) 'Otherwise it keeps the ownership of the keyboard events flow when the protection is active

			CurrentBackColor = GetBackColor()

			CheckState()

			' The box is added only after visibility, colors and enabled state are set, and
			' ResizeControl then gives it its final bounds.
			Container.AddBox(m_Control)

			ResizeControl()
		End If
	End Sub

	Protected Overrides Sub OnDisappear()
		If m_Control IsNot Nothing Then
			m_Control.Visible = False
			Container.RemoveBox(m_Control)
		End If
	End Sub
	''' <summary>
	''' Returns the caption strip width only when the control draws its own caption (AutoDrawCaption
	''' off and width above 2); otherwise the function falls through and returns the Integer default
	''' 0.
	''' </summary>
	Public Function GetCaptionWidth() As Integer
		If TypeOf Me Is Forms.ICaptionControl Then
			With DirectCast(Me, Forms.ICaptionControl)
				If Not .AutoDrawCaption _
					 AndAlso .CaptionWidth > 2 Then
					Return .CaptionWidth
				End If
			End With
		End If
	End Function
	''' <summary>
	''' Lays the toolbar across the top of the area right of the caption and returns how far the
	''' inner control must be pushed down: 0 when the toolbar is hidden, otherwise its height but
	''' never less than 26. Any exception, for example while the toolbar is not yet created, leaves
	''' the result at 0.
	''' </summary>
	Protected Overridable Function GetControlTopPosition() As Integer
		Dim top As Integer = 0

		Try
			Dim captionWidth As Integer = GetCaptionWidth()

			m_TB.Position = New System.Drawing.Point(captionWidth, 0)
			m_TB.Size = New System.Drawing.Size(Size.Width - captionWidth, 26)

			If m_TB.Visible Then
				If m_TB.Size.Height < 26 Then
					top = 26
				Else
					top = m_TB.Size.Height
				End If
			End If
		Catch
		End Try

		Return top
	End Function
	Protected Sub ResizeControl()
		If m_Control IsNot Nothing Then
			CheckState()

			Dim captionWidth As Integer = GetCaptionWidth()
			Dim zTop As Integer = GetControlTopPosition()

			' Insets.Left and .Top are offsets and Insets.Width and .Height are subtracted as the
			' right and bottom margins; PageRowsAreaHeight shifts everything below the container's
			' page rows.
			With Insets
				' Example: size 200x100, caption 50, zero insets and a visible 26px toolbar give a
				' rectangle of 150x74 starting 50px right and 26px down.
				Dim r As New System.Drawing.Rectangle(PositionInContainer.X + captionWidth + .Left,
													PositionInContainer.Y + Container.PageRowsAreaHeight + .Top + zTop,
													Size.Width - captionWidth - .Left - .Width,
													Size.Height - .Top - .Height - zTop)

				Dim r2 As System.Drawing.Rectangle

				' In edit mode the inner control is clipped to a frame 6px inside the wrapper on
				' every side, so the wrapper's own border stays visible and selectable; outside
				' edit mode it is shrunk by 1px per side, so the 150x74 example becomes 148x72.
				If Container.Editmode Then
					Dim r3 As New System.Drawing.Rectangle(
						 PositionInContainer.X + 6,
						 PositionInContainer.Y + Container.PageRowsAreaHeight + 6,
						 Size.Width - 12,
						 Size.Height - 12)

					r2 = System.Drawing.Rectangle.Intersect(r, r3)
				Else
					r2 = New System.Drawing.Rectangle(r.Left + 1, r.Top + 1, r.Width - 2, r.Height - 2)
				End If
				m_Control.SetBounds(r2.X, r2.Y, r2.Width, r2.Height)

				' Subscribers get the final clipped bounds, not the unclipped rectangle.
				RaiseEvent OnResizeControl(r2.Location, r2.Size)
			End With
		End If
	End Sub

	Protected Overrides Sub OnResize(ByRef Position As System.Drawing.Point, ByRef Size As System.Drawing.Size)
		ResizeControl()
	End Sub

	Protected Overrides Sub OnMove(ByRef Position As System.Drawing.Point, ByRef Size As System.Drawing.Size)
		ResizeControl()
	End Sub

	Protected Overrides Sub OnRefresh(Draw As Forms.Drawing)
		MyBase.OnRefresh(Draw)

		If TypeOf Me Is Forms.ICaptionControl Then
			With DirectCast(Me, Forms.ICaptionControl)
				If Not .AutoDrawCaption _
					AndAlso .CaptionWidth > 2 Then

					DrawCaption(Draw, .CurrentCaption, New System.Drawing.Rectangle(0, 0, .CaptionWidth, Size.Height))
				End If
			End With
		End If
	End Sub

	Protected Sub DrawCaption(Draw As Forms.Drawing,
									  CurrentCaption As String,
									  r As System.Drawing.Rectangle)

		' Nothing leaves the state at its default value, which is used when the control is
		' focusable but not active.
		Dim state As Skin.ControlState = Nothing
		If Not CanReceiveFocus Then
			state = OblaTec.BW2Browser.Skin.ControlState.Disabled
		ElseIf Active Then
			state = OblaTec.BW2Browser.Skin.ControlState.Focus
		End If
		Dim h As Integer = 0
		' The caption height is the measured text height, raised to at least one pixel less than
		' the style's button height; an empty caption keeps height 0.
		If CurrentCaption <> "" Then
			h = CInt(Draw.GetGraphics().MeasureString(CurrentCaption, Skin.ControlSkin.Font, New System.Drawing.SizeF(r.Width, r.Height)).Height)
			If h < Application.CurrentStyle.Metrics.ButtonHeight - 1 Then h = Application.CurrentStyle.Metrics.ButtonHeight - 1
		End If
		Skin.ControlSkin.DrawInputControl(
		  Draw,
		  r,
		  h,
		  state,
		  OblaTec.BW2Browser.Skin.ControlCaption.WindowsWrapperControl)

		Skin.ControlSkin.DrawCaption(
		  Draw,
		  r,
		  CurrentCaption,
		  state,
		  0,
		  New Skin.TextRenderInfo(OblaTec.BW2Browser.Skin.TextAlignment.Left, OblaTec.BW2Browser.Skin.TextAlignment.Left, System.Drawing.StringTrimming.EllipsisCharacter))

	End Sub

	Protected Overrides Sub OnEnterEditmode()

		If m_Control IsNot Nothing Then
			' The native control is disabled in edit mode so clicks and keys go to the designer
			' instead of the wrapped control.
			InnerControl.Enabled = False
		End If

		ResizeControl()

	End Sub
	Protected Overrides Sub OnLeaveEditmode()

		If m_Control IsNot Nothing Then
			InnerControl.Enabled = IsEnabled()
		End If

		ResizeControl()

	End Sub
	Protected Overrides Sub OnEditPropertyChanged(ByRef EditItem As BusinessObjects.BusinessItem,
																Name As String,
																NewValue As Object)
		' BackColor only changes the normal color; the displayed color follows after the next
		' GetBackColor evaluation.
		If Name = "BackColor" Then
			m_NormalColor = NewValue
			Refresh()
		ElseIf TypeOf Me Is Forms.IPropertyControl Then
			With DirectCast(Me, Forms.IPropertyControl)

				If Name = "CaptionWidth" Then
					.CaptionWidth = NewValue
				ElseIf Name = "PropertyName" Then
					.PropertyName = NewValue
				End If

			End With
		End If
	End Sub
	Protected Overrides Sub OnFillEditProperties(ByRef EditItem As BusinessObjects.BusinessItem)
		If EditItem.Properties.Exists("BackColor") Then
			EditItem.Properties("BackColor").Value = m_NormalColor
		End If

		If TypeOf Me Is Forms.IPropertyControl Then
			With DirectCast(Me, Forms.IPropertyControl)

				' This assumes the edit item always defines CaptionWidth and PropertyName whenever
				' the control implements IPropertyControl.
				EditItem.Properties("CaptionWidth").Value = .CaptionWidth

				Dim Current As String = .PropertyName

				With Container.BusinessItem.Properties
					Dim sn() As String = .GetNames()

					Dim list As New ListItems(sn, False)

					' The empty key lets the user select no bound property.
					list.Add("", GetCaptionByKey("BW2BrowseSelectNone"))

					For n As Integer = 0 To sn.GetUpperBound(0)
						If .Item(sn(n)).DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tString Then
							Dim s As String = sn(n)
							' Only the text after the last underscore is checked, in lower case,
							' for a "description" or "caption" prefix followed by exactly two
							' characters that must be numeric.
							Dim t() As String = Split(s, "_")
							Dim LocalizedCaption As String = t(t.GetUpperBound(0)).ToLower(System.Globalization.CultureInfo.InvariantCulture)
							If LocalizedCaption.StartsWith("description") AndAlso LocalizedCaption.Length = 13 Then
								If IsNumeric(LocalizedCaption.Substring(11)) Then
									' Example: "Item_Description01" has last segment
									' "description01" (13 characters, "01" numeric), so it becomes
									' "Item_Description[{CurrentLanguage}]"; other numbered
									' variants map to the same entry, which CaptionExists keeps
									' from being added twice.
									LocalizedCaption = s.Substring(0, s.Length - 2) & "[{CurrentLanguage}]"
									If Not list.CaptionExists(LocalizedCaption) Then
										list.Add(LocalizedCaption, LocalizedCaption)
									End If
								End If
							ElseIf LocalizedCaption.StartsWith("caption") AndAlso LocalizedCaption.Length = 9 Then
								If IsNumeric(LocalizedCaption.Substring(7)) Then
									LocalizedCaption = s.Substring(0, s.Length - 2) & "[{CurrentLanguage}]"
									If Not list.CaptionExists(LocalizedCaption) Then
										list.Add(LocalizedCaption, LocalizedCaption)
									End If
								End If
							End If
						End If
					Next

					list.Sort()
					EditItem.Properties("PropertyName").ListItems = list

					' A previously bound property name is restored only when one was set, so an
					' empty value keeps the list's default selection.
					If Current <> "" Then
						EditItem.Properties("PropertyName").Value = Current
					End If
				End With
			End With
		End If
	End Sub
	Protected Overrides ReadOnly Property CanReceiveFocus() As Boolean
		Get
			If Not Enabled Then
				Return False
			ElseIf Protection <> RoleProtector.ProtectionLevel.ReadWrite Then
				Return False
			Else
				Return MyBase.CanReceiveFocus()
			End If
		End Get
	End Property

	Protected Overrides Sub OnGotFocus()
		If m_Control IsNot Nothing Then
			CurrentBackColor = GetBackColor()
			' Focus is handed to the native control so keyboard input reaches it directly.
			InnerControl.Focus()
		End If
	End Sub

	Protected Overrides Sub OnLostFocus()
		If m_Control IsNot Nothing Then
			CurrentBackColor = GetBackColor()
		End If
	End Sub
	Protected Overrides Sub OnEnter(ByRef cancel As Boolean)
		If m_Control IsNot Nothing Then
			CurrentBackColor = GetBackColor()
			InvalidateDisplay()
			m_Control.Focus()
			m_Control.Focus()
		End If
	End Sub

	Protected Overrides Sub OnLeave(ByRef cancel As Boolean)
		If m_Control IsNot Nothing Then
			CurrentBackColor = GetBackColor()
			' Focus is returned to the container so the native control stops receiving keyboard
			' input after leaving.
			Container.Focus()
			InvalidateDisplay()
		End If
	End Sub

	Protected Overrides Sub OnNameChange(NewName As String)
		MyBase.OnNameChange(NewName)

		' Re-running OnInit rebuilds the menu items and toolbar for the new name.
		OnInit()
	End Sub

	Protected Overridable Sub OnReadOnlyChanged()
		ConfigureToolBar()
		ResizeControl()
		Refresh()
	End Sub

	Public ReadOnly Property ToolBar() As ToolBar
		Get
			Return m_TB
		End Get
	End Property

	Protected Overridable Sub OnConfigureMenu(menu As MenuBar)
	End Sub

	Protected Overridable Sub OnConfigureToolBar(tb As ToolBar)

	End Sub
	Protected Overridable Sub OnConfigureMenuItems()

	End Sub

	Protected Overridable Sub OnUpdateMenuItems()

	End Sub

	Public Delegate Sub OnFillToolbarEventHandler(Toolbar As ToolBar)
	Public Event OnFillToolbar As OnFillToolbarEventHandler

	Public Delegate Sub OnResizeControlEventHandler(Position As System.Drawing.Point, Size As System.Drawing.Size)
	Public Event OnResizeControl As OnResizeControlEventHandler

	Private m_FocusColor As System.Drawing.Color
	Private m_NormalColor As System.Drawing.Color
	Private m_DisabledColor As System.Drawing.Color
	Private m_BackColor As System.Drawing.Color

	Private WithEvents m_Control As System.Windows.Forms.Control

	Private ReadOnly m_MB As New MenuBar
	Private m_TB As ToolBar

	Private m_Insets As System.Drawing.Rectangle = New System.Drawing.Rectangle(0, 0, 0, 0)

	Private m_ConfigEditItemPropsFirstTime As Boolean = True

	Protected Sub ConfigureToolBar()
		' The toolbar is created lazily on the first configuration and reused afterwards; only
		' cell 0 is cleared, and a failure there is ignored.
		If m_TB Is Nothing Then
			m_TB = Application.Controls.CreateInstance("ToolBar", Me)
			m_TB.BorderStyle = ToolBarBorderStyle.Frame

		End If
		Try
			m_TB.Cell(0).Clear()
		Catch
		End Try

		' Menu item state is updated before the subclass and event handlers fill the toolbar, so
		' they see current state.
		OnUpdateMenuItems()
		OnConfigureToolBar(m_TB)

		RaiseEvent OnFillToolbar(m_TB)

		m_TB.Refresh()
	End Sub

	Protected Sub ConfigureMenuItems()
		MenuItem.Clear()
		OnConfigureMenuItems()

		OnUpdateMenuItems()
	End Sub

	Protected Sub ShowMenu(pt As System.Drawing.Point)
		' The popup menu is rebuilt from scratch on every show.
		m_MB.Clear()

		OnUpdateMenuItems()
		OnConfigureMenu(m_MB)

		m_MB.ShowPopUp(pt)
	End Sub


	Protected Overrides Sub OnMenuItemClick(Key As String, button As MouseButtons)

	End Sub

	Protected Property Insets As System.Drawing.Rectangle
		Get
			Return m_Insets
		End Get
		Set(value As System.Drawing.Rectangle)
			m_Insets = value
			ResizeControl()
			InvalidateDisplay()
		End Set
	End Property

	Private m_CustomReadOnly As Boolean = False

	Public Overridable Property [ReadOnly]() As Boolean
		Get
			' The effective read-only state combines the custom flag with disabled and unfocusable
			' states, so it can be true while m_CustomReadOnly is false.
			Return m_CustomReadOnly OrElse Not Enabled OrElse Not CanReceiveFocus
		End Get
		Set(value As Boolean)
			' OnReadOnlyChanged fires only when the combined value changes, so setting the flag on
			' an already disabled control triggers nothing.
			Dim tmp As Boolean = [ReadOnly]
			m_CustomReadOnly = value

			If tmp <> [ReadOnly] Then
				OnReadOnlyChanged()
			End If
		End Set
	End Property
	Protected Overridable Sub CheckState()
		If m_Control IsNot Nothing Then
			m_Control.Enabled = IsEnabled()
			CurrentBackColor = GetBackColor()
		End If
	End Sub

	Protected Overridable Function IsEnabled() As Boolean
		Return (Not Container.Editmode AndAlso Enabled AndAlso CanReceiveFocus)
	End Function

	Private Sub WindowsWrapperControl_PropertyChanged(sender As Forms.Control, PropertyName As String) Handles MyBase.PropertyChanged
		If PropertyName = "Enabled" Then CheckState()
	End Sub
	Protected Overridable Function GetBackColor() As System.Drawing.Color
		' With auto-adjust on, focus takes priority, then the disabled and unfocusable case; with
		' it off, the normal color is always used.
		If m_AutoAdjustBackColor Then
			If HasFocus() Then
				Return m_FocusColor
			Else
				If Not CanReceiveFocus AndAlso Not Enabled Then
					If [ReadOnly] Then
						Return m_DisabledColor
					Else
						Return Container.Backcolor
					End If
				Else
					Return m_NormalColor
				End If
			End If
		Else
			Return m_NormalColor
		End If

	End Function
	Public Property CurrentBackColor() As System.Drawing.Color
		Get
			Return m_BackColor
		End Get
		Set(value As System.Drawing.Color)
			' Only a real change is pushed to the inner control, avoiding repeated repaints from
			' the many callers.
			If Not m_BackColor.Equals(value) Then
				m_BackColor = value
				OnCurrentBackColorChanged()
			End If
		End Set
	End Property

	Protected Overridable Sub OnCurrentBackColorChanged()
		If InnerControl IsNot Nothing Then
			InnerControl.BackColor = CurrentBackColor
		End If
	End Sub

	Private m_AutoAdjustBackColor As Boolean = True

	Public Property AutoAdjustBackColor() As Boolean
		Get
			Return m_AutoAdjustBackColor
		End Get
		Set(value As Boolean)
			If m_AutoAdjustBackColor <> value Then
				m_AutoAdjustBackColor = value
				CurrentBackColor = GetBackColor()
			End If
		End Set
	End Property

	Public ReadOnly Property InnerControl() As System.Windows.Forms.Control
		Get
			Return m_Control
		End Get
	End Property
	Protected Sub SetInnerControl(Value As System.Windows.Forms.Control)
		' The previous control leaves the container's box list, but this method does not dispose
		' it.
		If m_Control IsNot Nothing Then
			Container.RemoveBox(m_Control)
		End If

		m_Control = Value

		If m_Control IsNot Nothing Then
			' TabStop off keeps the native control out of the Windows tab order, and it stays
			' hidden until OnAppear makes it visible.
			m_Control.TabStop = False
			m_Control.Visible = False
			Container.AddBox(m_Control)
		End If
	End Sub
	''' <summary>
	''' When the native control gets focus directly, for example by a mouse click, the wrapper is
	''' made the focused control too; errors from SetFocus are ignored.
	''' </summary>
	Private Sub m_Control_Enter(sender As Object, e As System.EventArgs) Handles m_Control.Enter
		Try
			SetFocus()
		Catch

		End Try
	End Sub

	Protected Overrides Sub OnFocusSet()
		If InnerControl IsNot Nothing Then
			InnerControl.Focus()
		End If
	End Sub

	Private Sub m_Control_Disposed(sender As Object, e As System.EventArgs) Handles m_Control.Disposed
		' Clearing the reference makes every later null check skip the disposed control.
		m_Control = Nothing
	End Sub
#Region " Per gestione DisplayToolBarItems"
	Private m_dispTBItem As IDictionary(Of String, Boolean) = New Dictionary(Of String, Boolean)(StringComparer.InvariantCultureIgnoreCase)

	''' <summary>
	''' A key reads true if it was set true, or otherwise if "all" is true. Setting a key false
	''' removes "all" so it stops overriding; setting "all" false clears every entry. Example: after
	''' ("all")=True then ("print")=False, "print" and every other unset key read false.
	''' </summary>
	Default Public Property DisplayToolBarItem(key As String) As Boolean
		Get
			Dim isActive As Boolean = False
			If Not m_dispTBItem.TryGetValue(key, isActive) OrElse isActive = False Then
				m_dispTBItem.TryGetValue("all", isActive)
			End If

			Return isActive
		End Get
		Set(value As Boolean)
			m_dispTBItem(key) = value
			If value = False Then
				If Not String.Equals(key, "all", StringComparison.InvariantCultureIgnoreCase) Then
					m_dispTBItem.Remove("all")
				Else
					m_dispTBItem.Clear()
				End If
			End If
			ConfigureToolBar()
		End Set
	End Property

	Public Function GetDisplayToolBarItems() As Hashtable
		Dim prop As New Hashtable
		For Each kv In m_dispTBItem
			prop.Add(kv.Key, kv.Value)
		Next
		Return prop
	End Function

	''' <summary>
	''' The base class offers no toolbar items; subclasses override this to list them.
	''' </summary>
	Public Overridable Function GetAvailableDisplayToolBarItems() As Hashtable
		Return New Hashtable()
	End Function
#End Region
End Class
End Namespace
