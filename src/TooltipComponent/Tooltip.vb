' Shows a borderless popup form as a tooltip for registered WinForms controls. SetTooltip stores a
' params array per control and hooks MouseEnter and MouseLeave. Mouse enter calls TriggerShow,
' which queues the control, params and position in m_Params and starts the initial timer. The tick
' calls Show, which builds panels through FillData and CreatePanel, places the form with
' GetLocation, starts the auto-pop timer and hooks the control's disposal, click, scroll and
' form-deactivate events. Hide later unhooks those events and records the time, which TriggerShow
' uses to choose the reshow delay.
Imports System.Drawing
Imports System.Windows.Forms
Imports Cursor = System.Windows.Forms.Cursor

Imports TooltipComponent.Panels.Caption
Imports TooltipComponent.Panels.Text
Imports TooltipComponent.Panels.RichText
Imports TooltipComponent.Panels.Table
Imports TooltipComponent.Panels.ImagePanel

Public Class Tooltip
    Implements IDisposable

    ''' <summary>
    ''' Created with the Tooltip and declared WithEvents so OnMouseLeave can handle its MouseLeave;
    ''' Dispose sets it to Nothing.
    ''' </summary>
    Private WithEvents m_Form As New TooltipForm(Me)
    ''' <summary>
    ''' Maps each registered control to the params array given to SetTooltip; re-registering
    ''' replaces the entry.
    ''' </summary>
    Private m_AssociatedControls As New Dictionary(Of Control, Object)
    ''' <summary>
    ''' Registration order of controls; the Active setter shows the tooltip for the last entry.
    ''' </summary>
    Private m_ControlsOrder As New List(Of Control)
    Protected WithEvents m_CurrentControl As Control
    Private m_CurrentRectangle As Rectangle
    Private m_Active As Boolean = True
    ''' <summary>
    ''' Environment.TickCount at the last Hide; stays 0 until the first hide, which TriggerShow
    ''' treats as no previous tooltip.
    ''' </summary>
    Private m_LastTooltipTime As Integer

    Private m_InitialTimer As New Timer
    Private m_PopTimer As New Timer
    Private m_DeactivatedTimer As New Timer

    ''' <summary>
    ''' Holds the pending or current request as exactly three items: control, params and position,
    ''' in that order.
    ''' </summary>
    Private m_Params As New List(Of Object)

    ''' <summary>
    ''' Set by GetLocation to how far the form was pushed left from the anchor when a balloon is
    ''' clamped at the screen's right edge; reset to 0 on every call.
    ''' </summary>
    Friend m_AnchorOffset As Integer
    ''' <summary>
    ''' The anchor GetLocation actually used after flipping sides to fit the working area.
    ''' </summary>
    Friend m_EffectiveAnchor As AnchorStyle

    Protected ReadOnly Property Form As TooltipForm
        Get
            Return m_Form
        End Get
    End Property

    Protected ReadOnly Property Container As Control
        Get
            Return Form.m_Panel
        End Get
    End Property

    Public ReadOnly Property ClientRectangle As Rectangle
        Get
            Return Form.ClientRectangle
        End Get
    End Property

    Public ReadOnly Property Rectangle As Rectangle
        Get
            Return Form.RectangleToScreen(ClientRectangle)
        End Get
    End Property

    ' Indicates the style of the tooltip
    Public Style As TooltipStyle = TooltipStyle.Rectangle

    ' Anchor point for the tooltip - can be top, bottom, left or right
    Public Anchor As AnchorStyle = AnchorStyle.Bottom

    ' The width in pixels of the balloon 'flap'
    Public BalloonTipSize As Integer = 20

    Public Padding As New Padding(2)

    ' Auto pop delay in milliseconds. Zero means infinity
    ' When the value is greater than 0, the tooltip will hide automatically when the period of milliseconds has been elapsed.
    Public AutoPopDelay As Integer = 5000

    Private m_InitialDelay As Integer = 300

    ' Specifies the "reshow" delay in milliseconds.
    ' Reshow delay is the time taken, after the cursor has left a control and entered it again, to show the tooltip
    Public ReshowDelay As Integer = 0

    Private m_BackColor As Color
    Private m_GradientColor As Color

    Public UseGradient As Boolean = False

    Public Event LinkClicked As LinkClickedEventHandler

    ''' <summary>
    ''' Shared by all instances and read only in the constructor, so it must be registered before a
    ''' Tooltip is created to affect it.
    ''' </summary>
    Private Shared m_FormInitAction As Action(Of TooltipForm) = Nothing

    Public Shared Sub RegisterFormInitAction(action As Action(Of TooltipForm))
        m_FormInitAction = action
    End Sub

    ' Ammout of time after mouse enter and before first tooltip is shown, in milliseconds
    Public Overridable Property InitialDelay As Integer
        Get
            Return m_InitialDelay
        End Get
        Set(ByVal value As Integer)
            m_InitialDelay = value
        End Set
    End Property

    ''' <summary>
    ''' Computes the screen location for the form from position, or from the cursor when position is
    ''' empty; Form must already have its final size because its Width and Height drive the flip and
    ''' clamp checks.
    ''' </summary>
    Protected Overridable Function GetLocation(ByVal position As Point) As Point
        Dim screenRect As Rectangle = Screen.GetWorkingArea(Cursor.Position)
        Dim pt As Point = Cursor.Position
        If position.IsEmpty Then
            position = pt
        End If

        ' For balloons the offset reported by the form is subtracted, horizontally for bottom or 0
        ' anchors and vertically for left or right anchors.
        If Style = TooltipStyle.Balloon Then
            If Anchor = AnchorStyle.Bottom OrElse Anchor = 0 Then
                position.X -= Form.m_AnchorOffset
            ElseIf Anchor = AnchorStyle.Left OrElse Anchor = AnchorStyle.Right Then
                position.Y -= Form.m_AnchorOffset
            End If
        End If

        m_AnchorOffset = 0

        Dim d As Integer
        ' The gap d keeps a bottom tooltip below the cursor image: a cursor 32 pixels high with
        ' hotspot Y of 10 gives d = 22; other anchors use a fixed 10.
        If Anchor = AnchorStyle.Bottom OrElse Anchor = 0 Then
            d = Cursor.Current.Size.Height - Cursor.Current.HotSpot.Y
        Else
            d = 10
        End If

        m_EffectiveAnchor = Anchor

        ' Flips to a side that fits. Bottom flips to Top only if it overflows the bottom and the
        ' room above exceeds 10% of the working area: top 0, height 1000, form height 200, Y 900,
        ' d 22 gives 1122 > 1000 and 690 > 100, so it flips.
        If Anchor = 0 AndAlso position.Y - (Form.Height + d) < screenRect.Top Then
            m_EffectiveAnchor = AnchorStyle.Bottom
        ElseIf Anchor = AnchorStyle.Bottom AndAlso
                position.Y + Form.Height + d > screenRect.Top + screenRect.Height AndAlso
                position.Y - Form.Height - 10 - screenRect.Top > screenRect.Height * 0.1 Then
            m_EffectiveAnchor = AnchorStyle.Top
        ElseIf Anchor = AnchorStyle.Left AndAlso position.X - (Form.Width + d) < screenRect.X Then
            m_EffectiveAnchor = AnchorStyle.Right
        ElseIf Anchor = AnchorStyle.Right AndAlso position.X + Form.Width + d >= screenRect.X + screenRect.Width AndAlso position.X - Form.Width - d > screenRect.X Then
            m_EffectiveAnchor = AnchorStyle.Left
        End If

        If m_EffectiveAnchor = AnchorStyle.Bottom Then
            position.Y += d
            ' Keeps the form's top edge inside the control so moving the cursor down onto the
            ' tooltip does not leave the control first.
            If TypeOf m_CurrentControl Is Control AndAlso Not m_CurrentControl.RectangleToScreen(m_CurrentControl.ClientRectangle).Contains(pt.X, position.Y) Then
                'Make sure the tooltip stays when we move down into tooltip
                position.Y = m_CurrentControl.RectangleToScreen(m_CurrentControl.ClientRectangle).Bottom - 1
            End If
        ElseIf m_EffectiveAnchor = 0 Then
            ' Anchor value 0 places the form above the point; if its bottom edge falls outside the
            ' control, it is snapped to the control's top.
            position.Y -= (Form.Height + 10)
            If TypeOf m_CurrentControl Is Control Then
                Dim ctrlRect As Rectangle = m_CurrentControl.RectangleToScreen(m_CurrentControl.ClientRectangle)
                Dim yp = position.Y + Form.Height
                If ctrlRect.Top > yp OrElse ctrlRect.Bottom < yp Then
                    position.Y = m_CurrentControl.RectangleToScreen(m_CurrentControl.ClientRectangle).Top - Form.Height
                End If
            End If
        ElseIf m_EffectiveAnchor = AnchorStyle.Left Then
            position.X -= (Form.Width + d)
        ElseIf m_EffectiveAnchor = AnchorStyle.Right Then
            position.X += d
        End If

        ' Check edge of screen
        If Form.Width + position.X > screenRect.X + screenRect.Width Then
            Dim x As Integer = position.X
            position.X = screenRect.X + screenRect.Width - Form.Width - d
            If Style = TooltipStyle.Balloon Then
                m_AnchorOffset = x - position.X
            End If
        End If

        Return position
    End Function

    Private Sub OnInitialTimerTick(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' Stopped first so the timer acts as a one-shot; m_Params must hold the three items
            ' queued by TriggerShow.
            m_InitialTimer.Stop()
            Show(CType(m_Params(0), Control), m_Params(1), CType(m_Params(2), Point))
        Catch ex As Exception
            HandleEventException(ex, "OnInitialTimerTick")
        End Try
    End Sub

    Private Sub OnPopTimerTick(ByVal sender As Object, ByVal e As EventArgs)
        Try
            m_PopTimer.Stop()
            Hide()
        Catch ex As Exception
            HandleEventException(ex, "OnPopTimerTick")
        End Try
    End Sub

    ''' <summary>
    ''' Repositions at the cursor and, if auto-pop is counting, restarts it so the delay counts from
    ''' this refresh.
    ''' </summary>
    Private Sub RefreshPosition()
        Form.Location = GetLocation(Point.Empty)

        If AutoPopDelay > 0 AndAlso m_PopTimer.Enabled Then
            ' reset pop timer
            m_PopTimer.Stop()
            m_PopTimer.Start()
        End If
    End Sub

    Public Overridable Sub TriggerShow(ByVal control As Control, ByVal params As Object)
        Me.TriggerShow(control, params, Point.Empty)
    End Sub

    ''' <summary>
    ''' Does nothing when inactive. Repeating a request for the visible control with equal params
    ''' only repositions it; different params hide the form first.
    ''' </summary>
    Public Overridable Sub TriggerShow(ByVal control As Control, ByVal params As Object, ByVal position As Point)
        If Active Then
            If Form.Visible AndAlso m_Params(0) Is control Then
                If ParamsEqual(m_Params(1), params) Then
                    RefreshPosition()
                    Return
                Else
                    Hide()
                End If
            End If

            Dim currentTime As Integer = Environment.TickCount
            ' A newer request replaces any queued one and cancels its pending timer.
            If m_Params.Count > 0 Then
                m_Params.Clear()
                m_InitialTimer.Stop()
            End If

            m_Params.AddRange(New Object() {control, params, position})
            Dim ms As Integer = InitialDelay

            ' Within 200 ms of the last Hide, ReshowDelay replaces InitialDelay, so moving between
            ' controls can show the next tooltip at once.
            If m_LastTooltipTime <> 0 AndAlso currentTime - m_LastTooltipTime < 200 Then
                ms = ReshowDelay
            End If

            ' A delay of 0 or less bypasses the timer and shows synchronously.
            If ms > 0 Then
                m_InitialTimer.Interval = ms
                m_InitialTimer.Start()
            Else
                OnInitialTimerTick(Me, EventArgs.Empty)
            End If
        End If
    End Sub

    Protected Overridable Sub OnShow()

    End Sub

    ''' <summary>
    ''' Does nothing when control is already the current control. It also returns early if the
    ''' control's form is not the active form or the cursor is outside the control's client area.
    ''' </summary>
    Public Overridable Sub [Show](ByVal control As Control, ByVal params As Object, ByVal position As Point)
        Dim currentForm As Form = Form.ActiveForm
        If m_CurrentControl IsNot control Then
            If TypeOf control is Control AndAlso currentForm IsNot control.FindForm() Then
                Return
            End If

            ' (Windows7) Prevent the Tooltip from appearing if the control is not visible.
            If Not control.ClientRectangle.Contains(control.PointToClient(Cursor.Position)) Then
                Return
            End If

            ' Suspend form layout logic until all panel data will fill.
            Form.SuspendLayout()
            FillData(params)

            m_CurrentControl = control

            ' These handlers, and the scroll and deactivate handlers below, are the ones Hide
            ' removes.
            AddHandler control.Disposed, AddressOf OnControlDisposed
            AddHandler control.MouseClick, AddressOf OnControlMouseClick

            If TypeOf control is Control Then
                Dim scrollable As ScrollableControl = GetScrollable(control)
                If scrollable IsNot Nothing Then
                    AddHandler scrollable.Scroll, AddressOf OnScroll
                End If
            End If

            Form.Init()

            ' Resume layout logic to get proper tooltip dimensions.
            Form.ResumeLayout()

            Form.Location = GetLocation(position)

            Form.Init()
            Form.Reset()

            Form.Show()

            If AutoPopDelay > 0 Then
                m_PopTimer.Interval = AutoPopDelay
                m_PopTimer.Start()
            End If

            ' Form deactivation is watched so the tooltip can hide when the application loses
            ' focus.
            AddHandler m_CurrentControl.FindForm().Deactivate, AddressOf ControlForm_Deactivate
            OnShow()
        End If
    End Sub

    ''' <summary>
    ''' Each element of params must be a BaseParams; each gets one panel, added in enumeration order
    ''' after the old panels are cleared.
    ''' </summary>
    Protected Overridable Sub FillData(ByVal params As Object)
        Form.ClearControls()

        For Each i As BaseParams In CType(params, IEnumerable)
            Dim pnl As Panels.ITooltipPanel = CreatePanel(i)
            pnl.OnFillData(i)
            Form.AddPanel(pnl)
        Next i
    End Sub

    Protected Overridable Sub CancelTimers()
        m_InitialTimer.Stop()
        m_PopTimer.Stop()
        m_DeactivatedTimer.Stop()
    End Sub

    ''' <summary>
    ''' Returns True when it hid the tooltip. It hides if the current control was disposed, or if
    ''' the cursor is outside both the tooltip and the control, so the cursor may move from the
    ''' control onto the tooltip.
    ''' </summary>
    Protected Overridable Function AutoHide() As Boolean
        CancelTimers()

        If m_CurrentControl IsNot Nothing Then
            If m_CurrentControl.IsDisposed Then
                m_CurrentControl = Nothing
                Me.Hide()
                Return True
            End If

            Dim pt As Point = Cursor.Position
            Dim tr As Rectangle = Me.Rectangle
            Dim cr As Rectangle = m_CurrentControl.RectangleToScreen(m_CurrentControl.ClientRectangle)

            If Not tr.Contains(pt) AndAlso Not cr.Contains(pt) Then
                Me.Hide()
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Safe to call when nothing is shown; it cancels timers and undoes what Show hooked.
    ''' </summary>
    Public Sub Hide()
        CancelTimers()
        If Form IsNot Nothing Then
            Form.Hide()
        End If

        If m_CurrentControl IsNot Nothing Then
            Dim scrollable As ScrollableControl = GetScrollable(m_CurrentControl)
            If scrollable IsNot Nothing Then
                RemoveHandler scrollable.Scroll, AddressOf OnScroll
            End If

            Dim parentForm As Form = m_CurrentControl.FindForm()

            If parentForm IsNot Nothing Then
                RemoveHandler parentForm.Deactivate, AddressOf ControlForm_Deactivate
            End If

            ' Runs while m_CurrentControl is still set, so overrides can still read it.
            OnHide()
            RemoveHandler m_CurrentControl.Disposed, AddressOf OnControlDisposed
            RemoveHandler m_CurrentControl.MouseClick, AddressOf OnControlMouseClick

            m_CurrentControl = Nothing
        End If

        ' Stamped on every Hide, including a Hide with no current control; TriggerShow compares
        ' against it.
        m_LastTooltipTime = Environment.TickCount
    End Sub

    Protected Overridable Sub OnHide()

    End Sub

    ''' <summary>
    ''' Walks from the control itself up through its parents and returns the first
    ''' ScrollableControl, or Nothing if the chain ends first.
    ''' </summary>
    Private Function GetScrollable(control As Control) As ScrollableControl
        While TypeOf control IsNot ScrollableControl
            If control IsNot Nothing Then
                control = control.Parent
            End If

            If control Is Nothing Then
                Return Nothing
            End If
        End While

        Return DirectCast(control, ScrollableControl)
    End Function

    ''' <summary>
    ''' Compares arrays element by element with Equals; arrays of different lengths are never equal.
    ''' </summary>
    Private Function ParamsEqual(ByVal p1 As Object(), ByVal p2 As Object()) As Boolean
        If p1.Length <> p2.Length Then
            Return False
        End If

        For i As Integer = 0 To p1.Length - 1
            If Not p1(i).Equals(p2(i)) Then
                Return False
            End If
        Next i

        Return True
    End Function

    ''' <summary>
    ''' Re-registering a control moves it to the end of m_ControlsOrder. If its tooltip is showing,
    ''' equal params only reposition it, while new params rehide and retrigger it.
    ''' </summary>
    Public Overridable Sub SetTooltip(ByVal control As Control, ByVal params As Object())
        If m_AssociatedControls.ContainsKey(control) Then
            If Me.Active AndAlso Form.Visible AndAlso m_Params.Count = 3 AndAlso m_Params(0) Is control Then
                If ParamsEqual(m_Params(1), params) Then
                    RefreshPosition()
                    Return
                Else
                    Me.Hide()
                    Me.TriggerShow(control, params)
                End If
            End If
            m_AssociatedControls.Remove(control)
            m_ControlsOrder.Remove(control)
            ' Removing before re-adding leaves each control with one subscription to each mouse
            ' handler.
            RemoveHandler control.MouseEnter, AddressOf OnControlMouseEnter
            RemoveHandler control.MouseLeave, AddressOf OnMouseLeave
        End If

        m_AssociatedControls.Add(control, params)
        m_ControlsOrder.Add(control)

        AddHandler control.MouseEnter, AddressOf OnControlMouseEnter
        AddHandler control.MouseLeave, AddressOf OnMouseLeave
    End Sub

    ''' <summary>
    ''' Unregistered controls are ignored; a tooltip already showing for the control is not hidden
    ''' here.
    ''' </summary>
    Public Sub RemoveTooltip(ByVal control As Control)
        If m_AssociatedControls.ContainsKey(control) Then
            RemoveHandler control.MouseEnter, AddressOf OnControlMouseEnter
            RemoveHandler control.MouseLeave, AddressOf OnMouseLeave

            m_AssociatedControls.Remove(control)
            m_ControlsOrder.Remove(control)
        End If
    End Sub

    Protected Friend Overridable Sub OnPaintBackground(ByVal e As PaintEventArgs)

    End Sub

    ''' <summary>
    ''' Chooses the panel by the params' runtime type, first match wins; an unknown type returns
    ''' Nothing.
    ''' </summary>
    Protected Overridable Function CreatePanel(o As BaseParams) As Panels.ITooltipPanel
        Dim control As System.Windows.Forms.Panel

        Select Case True
            Case TypeOf o Is Panels.Caption.Params
                control = New Panels.Caption(Me)
            Case TypeOf o Is Panels.Text.Params
                control = New Panels.Text(Me)
            Case TypeOf o Is Panels.RichText.Params
                control = New Panels.RichText(Me)
            Case TypeOf o Is Panels.Table.Params
                control = New Panels.Table(Me)
            Case TypeOf o Is Panels.ImagePanel.Params
                control = New Panels.ImagePanel(Me)
            Case Else
                Return Nothing
        End Select

        ' Padding.All is -1 when sides differ, so mixed padding is copied; only a uniform zero
        ' keeps the panel's own padding.
        If o.Padding.All <> 0 Then
            control.Padding = o.Padding
        End If

        control.Margin = New Padding(0)

        Return DirectCast(control, Panels.ITooltipPanel)
    End Function

    Protected Overridable Sub HandleEventException(ByVal ex As Exception, ByVal category As String)

    End Sub

    ''' <summary>
    ''' Wraps the LinkLabel event args so LinkClicked handlers can set Hide.
    ''' </summary>
    Friend Sub OnLinkLabelClicked(sender As Object, e As LinkLabelLinkClickedEventArgs)
        Try
            Me.OnLinkClicked(Me, New Utils.LinkClickedEventArgs(e))
        Catch ex As Exception
            HandleEventException(ex, "OnLinkLabelClicked")
        End Try
    End Sub

    Protected Overridable Sub OnLinkClicked(ByVal sender As Object, ByVal e As Utils.LinkClickedEventArgs)
        Try
            RaiseEvent LinkClicked(Me, e)

            ' Handlers of LinkClicked decide through e.Hide whether the tooltip closes after the
            ' click.
            If e.Hide Then
                Me.Hide()
            End If
        Catch ex As Exception
            HandleEventException(ex, "OnLinkClicked")
        End Try
    End Sub

    ''' <summary>
    ''' Handles MouseLeave of both the tooltip form and every registered control; if AutoHide
    ''' throws, it hides unconditionally.
    ''' </summary>
    Protected Sub OnMouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles m_Form.MouseLeave
        Try
            AutoHide()
        Catch
            Hide()
        End Try
    End Sub

    Protected Sub OnControlMouseEnter(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim ctrl As Control = CType(sender, Control)
            ' The params stored by SetTooltip are passed on, so a control missing from the
            ' dictionary throws and goes to HandleEventException.
            TriggerShow(ctrl, m_AssociatedControls(ctrl))
        Catch ex As Exception
            HandleEventException(ex, "OnControlMouseEnter")
        End Try
    End Sub

    ''' <summary>
    ''' Any click on the current control hides the tooltip.
    ''' </summary>
    Protected Sub OnControlMouseClick(ByVal sender As Object, ByVal e As MouseEventArgs)
        Try
            Hide()
        Catch ex As Exception
            HandleEventException(ex, "OnControlMouseClick")
        End Try
    End Sub

    ''' <summary>
    ''' Scrolling moves the control under the cursor, so AutoHide checks again whether the cursor is
    ''' still over control or tooltip.
    ''' </summary>
    Protected Sub OnScroll(ByVal sender As Object, ByVal e As ScrollEventArgs)
        Try
            AutoHide()
        Catch ex As Exception
            HandleEventException(ex, "OnScroll")
        End Try
    End Sub

    ''' <summary>
    ''' Disposing the current control disposes this whole Tooltip, including its form, before the
    ''' overridable hook runs.
    ''' </summary>
    Private Sub OnControlDisposed(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dispose()
            Me.OnControlDisposed()
        Catch ex As Exception
            HandleEventException(ex, "OnControlDisposed")
        End Try
    End Sub

    Protected Overridable Sub OnControlDisposed()

    End Sub

    ''' <summary>
    ''' Deactivation is checked 50 ms later by ControlForm_Deactivated instead of here, so
    ''' ActiveForm reflects the form that took activation.
    ''' </summary>
    Private Sub ControlForm_Deactivate(ByVal sender As Object, ByVal e As EventArgs)
        Try
            m_DeactivatedTimer.Start()
        Catch ex As Exception
            HandleEventException(ex, "ControlForm_Deactivate")
        End Try
    End Sub

    Private Sub ControlForm_Deactivated(ByVal sender As Object, ByVal e As EventArgs)
        Try
            m_DeactivatedTimer.Stop()
            ' Hides when no application form is active, or when a form other than the tooltip form
            ' took activation; activating the tooltip form itself keeps it shown.
            Dim activeForm As Form = Form.ActiveForm
            If activeForm Is Nothing Then
                Hide()
            ElseIf m_CurrentControl IsNot Nothing AndAlso activeForm IsNot Form Then
                Hide()
            End If
        Catch ex As Exception
            HandleEventException(ex, "ControlForm_Deactivated")
        End Try
    End Sub

    ''' <summary>
    ''' Stored only on the Tooltip; this setter does not change the form's color.
    ''' </summary>
    Public Property BackColor As Color
        Get
            Return m_BackColor
        End Get
        Set(ByVal value As Color)
            m_BackColor = value
        End Set
    End Property

    Public Property GradientColor As Color
        Get
            Return m_GradientColor
        End Get
        Set(value As Color)
            m_GradientColor = value
        End Set
    End Property

    ''' <summary>
    ''' Opacity and Font pass straight through to the tooltip form.
    ''' </summary>
    Public Property Opacity As Double
        Get
            Return Form.Opacity
        End Get
        Set(ByVal value As Double)
            Form.Opacity = Value
        End Set
    End Property

    Public Property Font As Font
        Get
            Return Form.Font
        End Get
        Set(ByVal value As Font)
            Form.Font = value
        End Set
    End Property

    ''' <summary>
    ''' Form defaults are set before the shared init action, so a registered action can override
    ''' them.
    ''' </summary>
    Public Sub New()
        Form.ShowInTaskbar = False
        Form.FormBorderStyle = FormBorderStyle.None
        Form.AllowDrop = False
        Form.BackColor = Color.LightYellow

        If m_FormInitAction IsNot Nothing Then
            m_FormInitAction(Me.Form)
        End If

        ' The initial interval is set here from InitialDelay; TriggerShow sets it again on each
        ' request.
        m_InitialTimer.Interval = Me.InitialDelay
        m_DeactivatedTimer.Interval = 50

        AddHandler m_InitialTimer.Tick, AddressOf OnInitialTimerTick
        AddHandler m_DeactivatedTimer.Tick, AddressOf ControlForm_Deactivated
        AddHandler m_PopTimer.Tick, AddressOf OnPopTimerTick
    End Sub

    ''' <summary>
    ''' Turning off hides the tooltip. Turning on, or setting True again while the form is hidden,
    ''' triggers the tooltip of the last registered control.
    ''' </summary>
    Public Overridable Property Active As Boolean
        Get
            Return m_Active
        End Get
        Set(ByVal value As Boolean)
            If value <> m_Active Then
                m_Active = value

                If Not value Then
                    Me.Hide()
                ElseIf m_ControlsOrder.Count > 0 Then
                    ' Show topmost Tooltip
                    Dim control As Control = m_ControlsOrder(m_ControlsOrder.Count - 1)
                    Me.TriggerShow(control, m_AssociatedControls(control))
                End If
            ElseIf Not Form.Visible AndAlso m_ControlsOrder.Count > 0 Then
                ' Show topmost Tooltip
                Dim control As Control = m_ControlsOrder(m_ControlsOrder.Count - 1)
                Me.TriggerShow(control, m_AssociatedControls(control))
            End If
        End Set
    End Property

    ''' <summary>
    ''' disposedValue makes repeat calls no-ops. Hide runs before the form is disposed so handlers
    ''' are unhooked while the current control is still known.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If disposedValue = False Then
            If disposing Then
                If m_Params.Count > 0 Then
                    m_Params.Clear()
                End If

                Hide()
                m_CurrentControl = Nothing

                If m_Form IsNot Nothing Then
                    m_Form.Dispose()
                    m_Form = Nothing
                End If
            End If
        End If

        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Set after the first Dispose call, whether or not disposing was True.
    ''' </summary>
    Private disposedValue As Boolean = False

    Public Delegate Sub LinkClickedEventHandler(ByVal sender As Object, ByVal e As Utils.LinkClickedEventArgs)
End Class
