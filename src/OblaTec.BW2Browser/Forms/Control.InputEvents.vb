' Routes focus, mouse, wheel, keyboard, resize, move, edit-mode and hotkey input for a control
' drawn by its host form, and shows the help balloons tied to it. Friend entry points such as
' DoEnter, DoLeave, MouseDown, MouseMove, MouseUp, KeyDown and KeyUp are called by the host or by
' the parent control. Each one checks visibility, edit mode and its busy or reentrancy flags. It
' then forwards the event to the child under the pointer or to the parent, and finally calls an
' empty Protected Overridable On... hook that subclasses fill in. Most exceptions thrown by hooks
' are caught and traced, so a failing control does not stop the dispatch. The context-help balloon
' and the message balloon are each held in one shared field, because the Shared methods
' HideContextHelp and HideBalloons use them.
#Region "Imports"

Imports System.Xml.Serialization
Imports OblaTec.BW2Browser.Configuration
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Controls.Design
Imports OblaTec.BW2Browser.Core
Imports OblaTec.BW2Browser.Forms.FormBuilder
Imports OblaTec.BW2Browser.S88
Imports OblaTec.BW2Browser.TextToSpeech
Imports OblaTec.Base.Global
Imports OblaTec.Shared.Windows.Office

#End Region

Namespace Forms
    Partial Public Class Control
        Implements IEditable, IComparable, IDisposable, IntelliSensePropertyProvider

#Region "Declarations"

#End Region

#Region "Public properties"

#Region "Visibility/Activation/Disposal"
#Region "Visible"

#End Region
#End Region

#Region "Parent/Children"


#End Region

#End Region

#Region "Internal properties"

#Region "Visibility/Activation/Disposal"
#Region "Visible"
#End Region
#End Region

#Region "Parent/Children/Container"
#End Region

#End Region

#Region "Private properties"

#Region "Display"

#End Region

#Region "Visibility/Active/Disposal"
#Region "Enabled"

#End Region
#End Region

#End Region

#Region "Methods"

#Region "Visibility/Activation/Disposal"
#Region "Visible"
#End Region

#Region "OnEnter,OnLeave"
        ''' <summary>
        ''' Activates this control. m_Entering blocks reentry, so a nested call made while OnEnter
        ''' runs returns False at once. Activate is raised and an open context-help balloon is
        ''' refreshed only when OnEnter did not cancel. The function returns True on success and
        ''' False on cancel or reentry.
        ''' </summary>
        Friend Function DoEnter(ByVal LastActive As Control) As Boolean
            If m_Entering = True Then
                Return False
            End If

            ' Set before the repaint request and the hook, so Active already reports True during
            ' OnEnter and during any painting that reads it.
            m_Entering = True

            Me.InvalidateDisplay()
            Dim Cancel As Boolean
            Try
                ' An exception from OnEnter is only traced; Cancel keeps its default False, so
                ' entering still succeeds.
                Me.OnEnter(Cancel)
            Catch ex As Exception
                Me.TraceError(ex)
            End Try

            ' Cleared before Activate is raised, so a handler that enters this control again is
            ' not rejected by the reentrancy guard.
            m_Entering = False
            If Cancel = True Then
                Return False
            Else
                RaiseEvent Activate(Me, LastActive)

                ' Only refreshes a balloon that is already open, so it now shows this control's
                ' help; no balloon is created here when none is open.
                If Not m_BalloonForm Is Nothing Then
                    Me.ShowContextHelp()
                End If

                Return True
            End If
        End Function
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' OnEnter is called when the control receives focus. If the
        ''' control is disabled, OnEnter is not called. A control must be enabled in order
        ''' to receive focus.
        ''' </summary>
        ''' <param name="cancel">overwrite to cancel OnEnter event</param>
        ''' -----------------------------------------------------------------------------
        Protected Overridable Sub OnEnter(ByRef cancel As Boolean)
        End Sub

        'Leaving the control, retains reentrancy.

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' DoLeave
        ''' </summary>
        ''' <param name="NextActive">the control that will be activated</param>
        ''' <returns>false if leaving was cancelled</returns>
        ''' -----------------------------------------------------------------------------
        Friend Function DoLeave(ByVal NextActive As Control) As Boolean
            ' A reentrant call, for example one started from OnLeave or from a DeActivate handler,
            ' reports success at once instead of running the leave sequence twice.
            If m_Leaving Then Return True
            m_Leaving = True
            Dim cancel As Boolean
            Try
                Me.OnLeave(cancel)
            Catch ex As Exception
                ' A throwing OnLeave is traced as a warning and counts as not cancelled, so the
                ' control is still left.
                Me.TraceWarning(ex)
            End Try
            If cancel Then
                ' On cancel the flag is cleared first and IgnoreDeActivate tells listeners that
                ' the focus change was refused; the function returns False.
                m_Leaving = False
                RaiseEvent IgnoreDeActivate(Me, NextActive)
                Return False
            Else
                ' The Finally resets m_Leaving even when a DeActivate handler throws; otherwise
                ' Active would keep reporting False for this control.
                Try
                    RaiseEvent DeActivate(Me, NextActive)
                Finally
                    m_Leaving = False
                End Try
                Return True
            End If
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' OnLeave can be used to cancel leaving a control
        ''' </summary>
        ''' <param name="cancel">cancel leaving</param>
        ''' -----------------------------------------------------------------------------
        Protected Overridable Sub OnLeave(ByRef cancel As Boolean)
        End Sub

#End Region

        Public Property Active() As Boolean
            Get
                If Me.Container.Host Is Nothing Then
                    Return False
                Else
                    ' Reports True while DoEnter runs, even before the host records this control
                    ' as active. Reports False while DoLeave runs, even though the host still
                    ' holds it.
                    Return ((Me.Container.Host.ActiveControl Is Me) OrElse m_Entering) AndAlso (Not m_Leaving)
                End If
            End Get
            Set(ByVal Value As Boolean)
                ' Setting the value goes through the host's ActiveControl. Clearing it also closes
                ' the shared context-help balloon. Any exception is swallowed, so the setter never
                ' throws to its caller.
                Try
                    If Value Then
                        If Not Me.Container.Host Is Nothing Then
                            Me.Container.Host.ActiveControl = Me
                        End If
                    Else
                        Me.Container.Host.ActiveControl = Nothing

                        Me.HideContextHelp()
                    End If
                Catch

                End Try
            End Set
        End Property

        ''' <summary>
        ''' Determines whether the control can actually have the focus
        ''' </summary>
        Public ReadOnly Property FocusEnabled() As Boolean
            Get
                ' When the owner is a Container, a collapsed or protected container blocks focus
                ' whatever the control's own state. For example, a visible, enabled control inside
                ' a collapsed container gives False.
                If TypeOf m_Container Is Container Then
                    Dim Con As Container = CType(m_Container, Container)
                    If Not Con.Expanded Then Return False
                    If Con.m_Protector.IsProtected Then Return False
                End If
                Return CanReceiveFocus AndAlso m_Visible AndAlso m_Enabled
            End Get
        End Property

        Protected Overridable ReadOnly Property CanReceiveFocus() As Boolean
            Get
                ' Focus is refused only at FullProtection; every lower protection level still
                ' allows this control to take focus.
                Return Me.Protection <> RoleProtector.ProtectionLevel.FullProtection
            End Get
        End Property


#Region "OnFocusSet,OnRefresh,OnPaint"


        ''' <summary>
        ''' set focus internal
        ''' </summary>
        Friend Sub SetFocusInner()

            ' The flag is set and a repaint requested before anything else, so OnFocusSet and the
            ' repaint both see the focused state.
            m_hasFocus = True

            Me.InvalidateDisplay()

            Try
                If Me.Container IsNot Nothing Then
                    If Me.Container.Host IsNot Nothing Then
                        If Me.Container.Host.GetForm IsNot Nothing Then
                            ' The host form is given keyboard focus only when none of its child
                            ' windows already holds it, so a child window that has focus keeps it.
                            If Not HasChildFocus(Me.Container.Host.GetForm()) Then
                                Me.Container.Host.GetForm().Focus()
                            End If
                        End If
                    End If
                End If
            Catch
            End Try

            Me.OnFocusSet()
        End Sub
        Protected Overridable Sub OnFocusSet()
        End Sub

        ''' <summary>
        ''' Refresh is called during the designer/debugging mode. It should update the
        ''' requested data from the database.
        ''' </summary>
        ''' <param name="Draw"></param>
        Protected Overridable Sub OnRefresh(ByVal Draw As Drawing)
        End Sub
        ''' <summary>
        ''' Paints the control on a graphics layer.
        ''' </summary>
        ''' <param name="g">A reference to a graphics layer</param>
        Protected Overridable Sub OnPaint(ByVal g As Graphics)
        End Sub
#End Region

#Region "OnDoubleClick,OnMouseDown,OnMouseMove,OnMouseUp,OnMouseLeave,OnMouseEnter"

        Protected Overridable Function IsDoubleClickEnabled() As Boolean
            ' By default double clicks follow the enabled state; an override can allow them on a
            ' disabled control.
            Return m_Enabled
        End Function


        Friend Sub DoubleClick()
            ' Forwarded down the chain of hovered children. The deepest one gets the coordinates
            ' of the last MouseDown, because the double click carries no position. Those
            ' coordinates are already in that control's own space, because MouseDown translated
            ' them before storing.
            If Me.IsDoubleClickEnabled AndAlso (Not Hidden()) AndAlso (Not m_Container.Editmode) Then
                If m_MouseOverChild IsNot Nothing Then
                    m_MouseOverChild.DoubleClick()
                Else
                    Me.OnDoubleClick(m_LastMouseDown.X, m_LastMouseDown.Y)
                End If
            End If
        End Sub

        ''' <summary>
        ''' raised after a double click on the control
        ''' </summary>
        Protected Overridable Sub OnDoubleClick(ByVal x As Integer, ByVal y As Integer)
        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Receives MouseDown event from Form
        ''' </summary>
        ''' <param name="x"></param>
        ''' <param name="y"></param>
        ''' <param name="Buttons"></param>
        ''' -----------------------------------------------------------------------------
        Friend Sub MouseDown(ByVal x As Integer, ByVal y As Integer, ByVal Buttons As System.Windows.Forms.MouseButtons)
            ' Ignored while hidden, in edit mode, or while this control is still inside
            ' OnMouseDown or OnMouseMove (m_Busy); this drops mouse input that arrives during a
            ' hook.
            If Not Me.Hidden() AndAlso (Not m_Container.Editmode) AndAlso (Not m_Busy) Then
                Try

                    ' Stays True only for the length of this call, and code run during it can read
                    ' it through MouseDownClicked; the Finally resets it even when forwarding
                    ' throws.
                    m_MouseDownClicked = True
                    m_LastMouseDown = New Point(x, y)

                    If m_MouseOverChild IsNot Nothing Then
                        ' x + P - (C + P) reduces to x - C, which turns the point into the child's
                        ' own coordinates. Example: x = 50 with the child at Position.X = 20 gives
                        ' 30.
                        m_MouseOverChild.MouseDown(x + m_Position.X - (m_MouseOverChild.Position.X + m_Position.X), y + m_Position.Y - (m_MouseOverChild.Position.Y + m_Position.Y), Buttons)

                        ' Remembers the pressed child, so later moves and the release still reach
                        ' it after the pointer leaves its rectangle.
                        m_MouseDownChild = m_MouseOverChild
                    Else
                        ' Only the control that handles the press itself takes focus. A parent
                        ' whose child received the press does not take focus.
                        If Me.Enabled AndAlso Not Me.HasFocus Then
                            'make sure I have the focus,and set focus if applicable
                            If Me.CanReceiveFocus Then Me.SetFocus()
                        End If

                        ' Set around the hook, so mouse input that arrives from inside OnMouseDown
                        ' is dropped by the early checks.
                        m_Busy = True
                        Try
                            Me.OnMouseDown(x, y, Buttons)
                        Catch ex As Exception
                            Me.TraceError(ex)
                        End Try
                        m_Busy = False

                    End If
                Finally
                    m_MouseDownClicked = False
                End Try
            End If

        End Sub
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' OnMouseDown
        ''' </summary>
        ''' <param name="x"></param>
        ''' <param name="y"></param>
        ''' <param name="Buttons"></param>
        ''' -----------------------------------------------------------------------------
        Protected Overridable Sub OnMouseDown(ByVal x As Integer, _
                    ByVal y As Integer, ByVal Buttons As System.Windows.Forms.MouseButtons)
        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Mouse Move Event, pretty much self-explanatory
        ''' </summary>
        ''' <param name="x"></param>
        ''' <param name="y"></param>
        ''' -----------------------------------------------------------------------------
        Friend Sub MouseMove(ByVal x As Integer, ByVal y As Integer)

            ' Same guards as MouseDown, so moves are dropped while this control's own mouse hook
            ' is running.
            If Me.Hidden() OrElse m_Container.Editmode OrElse m_Busy Then Exit Sub
            ' The pressed child gets every move first, even outside its rectangle, which keeps a
            ' drag going. If it is also the hovered child, it receives the move a second time in
            ' the loop below.
            If m_MouseDownChild IsNot Nothing Then
                m_MouseDownChild.MouseMove(x - m_MouseDownChild.Position.X, y - m_MouseDownChild.Position.Y)
            End If

            Dim I As Integer
            Dim Handled As Boolean
            ' The local point is converted back by adding this control's position before it is
            ' tested against each child's Rect. Example: a control at (100,40) with local point
            ' (10,5) tests (110,45). Only the first visible child, in index order, handles the
            ' move.
            For I = 0 To m_ChildCount - 1
                If m_Children(I).Rect.Contains(x + m_Position.X, y + m_Position.Y) AndAlso m_Children(I).Visible Then
                    m_Children(I).MouseMove(x + m_Position.X - (m_Children(I).Position.X + m_Position.X), y + m_Position.Y - (m_Children(I).Position.Y + m_Position.Y))
                    ' When the hovered child changes, the old one gets MouseLeave before the new
                    ' one gets MouseEnter, and the host-wide hover field is updated.
                    If m_MouseOverChild IsNot m_Children(I) Then
                        If m_MouseOverChild IsNot Nothing Then m_MouseOverChild.MouseLeave()
                        m_MouseOverChild = m_Children(I)
                        FormHost.m_MouseOverControl = m_Children(I)
                        m_MouseOverChild.MouseEnter()
                    End If
                    Handled = True
                    Exit For
                End If
            Next
            ' No child was hit: the last hovered child is left, and the host-wide hover field
            ' points back at this control.
            If m_MouseOverChild IsNot Nothing AndAlso Not Handled Then
                m_MouseOverChild.MouseLeave()
                m_MouseOverChild = Nothing
                FormHost.m_MouseOverControl = Me
            End If


            ' The control's own hook runs after the children have been served, even when a child
            ' handled the move.
            m_Busy = True
            Try
                Me.OnMouseMove(x, y)
            Catch ex As Exception
                Me.TraceError(ex)
            End Try
            m_Busy = False

        End Sub

        Protected Overridable Sub OnMouseMove(ByVal x As Integer, ByVal y As Integer)
        End Sub


        ''' <summary>
        ''' receive a MouseUp event
        ''' </summary>
        Friend Sub MouseUp(ByVal x As Integer, ByVal y As Integer)
            ' There is no m_Busy check here, so a release is never dropped because a hook is
            ' running.
            If Me.Hidden() OrElse m_Container.Editmode Then Exit Sub
            ' Copies of the fields are taken before forwarding, because a child's handlers may
            ' change m_MouseOverChild or m_MouseDownChild. A child that is both hovered and
            ' pressed receives the release only once.
            Dim MouseOver As Control = m_MouseOverChild
            Dim MouseDown As Control = m_MouseDownChild
            Try
                If MouseOver IsNot Nothing Then
                    MouseOver.MouseUp(x + m_Position.X - (MouseOver.Position.X + m_Position.X), y + m_Position.Y - (MouseOver.Position.Y + m_Position.Y))
                End If
                If (MouseDown IsNot Nothing) AndAlso (Not MouseDown Is MouseOver) Then
                    MouseDown.MouseUp(x + m_Position.X - (MouseDown.Position.X + m_Position.X), y + m_Position.Y - (MouseDown.Position.Y + m_Position.Y))
                End If
            Finally
                MouseOver = Nothing
                MouseDown = Nothing
                ' The pressed child is cleared in the Finally even when a child throws, so the
                ' drag always ends with the release.
                m_MouseDownChild = Nothing
            End Try

            Try
                ' The own hook always runs after the children, whether or not any child received
                ' the release.
                Me.OnMouseUp(x, y)
            Catch ex As Exception
                Me.TraceError(ex)
            End Try
        End Sub

        ''' <summary>
        ''' receive a MouseUp event
        ''' </summary>
        Protected Overridable Sub OnMouseUp(ByVal x As Integer, ByVal y As Integer)
        End Sub
        ''' <summary>
        ''' leave control; MouseOverChild is set to null.
        ''' </summary>
        Friend Sub MouseLeave()
            ' Cascades depth first, so every control along the hovered chain gets its leave
            ' notification.
            If m_MouseOverChild IsNot Nothing Then
                m_MouseOverChild.MouseLeave()
            End If
            m_MouseOverChild = Nothing
            ' The hook is skipped once the control is disposed or no longer has a container box.
            If Not Me.Disposed AndAlso Me.Container IsNot Nothing AndAlso Me.Container.Box IsNot Nothing Then
                Try
                    Me.OnMouseLeave()
                Catch ex As Exception
                    Me.TraceError(ex)
                End Try
            End If

        End Sub

        ''' <summary>
        ''' In cases of Form resource Hyperlinks can be colored according to mouse
        ''' activity in the base widget.
        ''' </summary>
        Protected Overridable Sub OnMouseLeave()
        End Sub


        ''' <summary>
        ''' Receive mouseEnter.
        ''' </summary>
        Friend Sub MouseEnter()
            Try

                ' An exception from the hook is traced, so MouseMove continues with its own
                ' OnMouseMove call.
                Me.OnMouseEnter()

            Catch ex As Exception
                Me.TraceError(ex)
            End Try
        End Sub
        Protected Overridable Sub OnMouseEnter()
        End Sub

#End Region

#Region "OnMouseWheel"

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Overridable MouseWheel received by the control
        ''' </summary>
        ''' <param name="Delta"></param>
        ''' -----------------------------------------------------------------------------
        Public Sub MouseWheel(ByVal Delta As Integer, Optional ByVal sender As Object = Nothing)
            Try
                ' Any tooltip is turned off first, before any early exit.
                Me.Container.ToolTipTextDeActivate()
                'handles correct passing of mousewheel to parents with scrollbars
                If Not m_Enabled Then
                    Me.ParentMouseWheel(Delta)
                    Exit Sub
                End If
                If Me.Hidden() Then Exit Sub
                If m_Container.Editmode Then Exit Sub


                If TypeOf Me Is IScrollable Then
                    'do we have a vertical scrollbar?
                    Dim S As IScrollable = CType(Me, IScrollable)

                    ' The control's own vertical bar scrolls only when it exists, is visible, is
                    ' enabled and is not locked; otherwise the wheel goes to OnMouseWheel.
                    If (Not S.ScrollV Is Nothing) AndAlso S.ScrollV.Visible AndAlso S.ScrollV.Enabled AndAlso (Not S.ScrollV.ChangeLock) Then
                        ' At a limit the bar cannot move further, so the wheel goes to
                        ' OnMouseWheel, which by default passes it to the parent. Example: Delta
                        ' -120 with Value = Max moves the enclosing control instead; the same
                        ' happens for Delta +120 with Value = Min.
                        If Delta < 0 AndAlso S.ScrollV.Value = S.ScrollV.Max Then
                            Me.OnMouseWheel(Delta)
                        ElseIf Delta > 0 AndAlso S.ScrollV.Value = S.ScrollV.Min Then
                            Me.OnMouseWheel(Delta)
                        Else
                            S.ScrollV.MouseWheel(Delta, Me)
                        End If
                    Else
                        Me.OnMouseWheel(Delta)
                    End If
                Else
                    Me.OnMouseWheel(Delta)
                End If
            Catch ex As Exception
                Me.TraceError(ex)
            End Try
        End Sub
        ''' <summary>
        ''' By default the wheel bubbles up; an override that consumes it stops the bubbling.
        ''' </summary>
        Protected Overridable Sub OnMouseWheel(ByVal Delta As Integer)
            Me.ParentMouseWheel(Delta)
        End Sub

        ''' <summary>
        ''' The parent control is tried first, then the host. With neither set, the wheel is
        ''' dropped. The sender is this control.
        ''' </summary>
        Friend Sub ParentMouseWheel(ByVal Delta As Integer)
            If m_Parent IsNot Nothing Then
                m_Parent.MouseWheel(Delta, Me)

            ElseIf m_Container IsNot Nothing AndAlso (Not m_Container.Host Is Nothing) Then
                m_Container.Host.MouseWheel(Delta, Me)

            End If
        End Sub

#End Region
#Region "KeyDown,KeyUp"
        Friend ReadOnly Property MouseDownClicked() As Boolean
            Get
                Return m_MouseDownClicked
            End Get
        End Property


        ''' <param name="x"></param>
        ''' <param name="y"></param>
        Public Overridable Function FindMouseOver(ByVal x As Integer, ByVal y As Integer) As Control
            ' The base version returns itself for any point; overrides can return a sub-element
            ' under the pointer.
            Return Me
        End Function

        Public Sub KeyDown(ByVal KeyCode As Integer, ByVal ControlPressed As Boolean, ByVal ShiftPressed As Boolean, ByVal AltPressed As Boolean)

            ' A disabled control, or one whose container is in edit mode, hands the key unchanged
            ' to its parent, or to the host when there is no parent.
            If Not m_Enabled OrElse Me.Container.InEditmode Then
                'if disabled or in editmode, the event propagates to the parent

                If m_Parent IsNot Nothing Then
                    m_Parent.KeyDown(KeyCode, ControlPressed, ShiftPressed, AltPressed)
                Else
                    Me.Container.Host.KeyDown(KeyCode, ControlPressed, ShiftPressed, AltPressed)
                End If
            Else
                ' Tab moves to the next control only when TabStop and HandleTab are both set;
                ' Shift reverses the direction. Otherwise Tab is dropped here and never reaches
                ' OnKeyDown.
                If KeyCode = Keys.Tab Then
                    If Me.TabStop AndAlso m_HandleTab Then
                        'tab key; go to the next widget
                        If ShiftPressed Then
                            Me.GotoPreviousTab()
                        Else
                            Me.GotoNextTab()
                        End If
                    End If
                ElseIf KeyCode <> Keys.F1 OrElse m_CurrentContextHelp = "" Then
                    Try
                        Me.OnKeyDown(KeyCode, ControlPressed, ShiftPressed, AltPressed)
                        Me.UpdateDisplay()
                    Catch ex As Exception
                        Me.TraceError(ex)
                    End Try
                End If
            End If
        End Sub
        'first control which handles this class will be able to suppress Form default behaviour
        '(f.e. a treeview can handle keydowns while an edit does not)
        Protected Property HandleTab() As Boolean
            Get
                Return m_HandleTab
            End Get
            Set(ByVal value As Boolean)
                m_HandleTab = value
            End Set
        End Property

        ''' <summary>
        ''' Overrides should call this function to determine whether a specific key was pressed by the
        ''' user when the control was in focus.
        ''' </summary>
        ''' <param name="KeyCode">The KeyCode that was pressed</param>
        ''' <param name="ControlPressed">true if the control key was pressed as well</param>
        ''' <param name="ShiftPressed">true if the shift key was pressed as well</param>
        ''' <param name="AltPressed">true if the alt key was pressed as well</param>
        Protected Overridable Sub OnKeyDown(ByVal KeyCode As Integer, ByVal ControlPressed As Boolean, ByVal ShiftPressed As Boolean, ByVal AltPressed As Boolean)
            ' The default passes the key up to the parent, or to the host at the top; an override
            ' can call the base version for keys it does not handle.
            If m_Parent IsNot Nothing Then
                m_Parent.KeyDown(KeyCode, ControlPressed, ShiftPressed, AltPressed)
            ElseIf (Not Me.Container Is Nothing) AndAlso (Not Me.Container.Host Is Nothing) Then
                Me.Container.Host.KeyDown(KeyCode, ControlPressed, ShiftPressed, AltPressed)
            End If

        End Sub
        ''' <param name="ControlPressed">true if the control key was pressed as well</param>
        ''' <param name="ShiftPressed">true if the shift key was pressed as well</param>
        ''' <param name="AltPressed">true if the alt key was pressed as well</param>
        Protected Overridable Function OnKeyUp(ByVal KeyCode As Integer, ByVal ControlPressed As Boolean, ByVal ShiftPressed As Boolean, ByVal AltPressed As Boolean) As Boolean
            ' Without a parent nothing is returned, so the result is False, meaning not handled.
            If m_Parent IsNot Nothing Then
                Return m_Parent.KeyUp(KeyCode, ControlPressed, ShiftPressed, AltPressed)
            End If
        End Function
        ''' <param name="ControlPressed">true if the control key was pressed as well</param>
        ''' <param name="ShiftPressed">true if the shift key was pressed as well</param>
        ''' <param name="AltPressed">true if the alt key was pressed as well</param>
        Public Function KeyUp(ByVal KeyCode As Integer, ByVal ControlPressed As Boolean, ByVal ShiftPressed As Boolean, ByVal AltPressed As Boolean) As Boolean
            ' Exit Function returns False here. A disabled control, a container in edit mode, or a
            ' Tab that this control handles all end KeyUp without further work. Keys.Tab has the
            ' value 9.
            If Not m_Enabled Then Exit Function
            'no actual processing; KeyDown and KeyPress do the actual work.
            'all we do here is handle the correct handling and dispatching of TAB and F1
            If Not Me.Container Is Nothing AndAlso Me.Container.InEditmode Then Exit Function
            If KeyCode = 9 AndAlso m_HandleTab Then Exit Function
            If KeyCode = Keys.F1 Then
                ' F1 is first offered to the business item as a "Help" control event naming the
                ' host-wide focus control. If that event is marked Handled, the balloon is skipped
                ' and True is returned; otherwise context help is shown and False is returned.
                If Not Me.Container.BusinessItem Is Nothing AndAlso Not FormHost.FocusControl Is Nothing Then
                    Dim e As New ControlEventArg("Help", Nothing)
                    Me.Container.BusinessItem.CallOnControlEvent(FormHost.FocusControl, e)
                    If e.Handled Then
                        Return True
                    End If
                End If
                ShowContextHelp()
            Else
                Try
                    ' Other keys return OnKeyUp's result; when the hook throws, the error is
                    ' traced and False is returned.
                    Return OnKeyUp(KeyCode, ControlPressed, ShiftPressed, AltPressed)
                Catch ex As Exception
                    Me.TraceError(ex)
                End Try
            End If

        End Function

#Region "Context Help Form"
        ''' <summary>
        ''' Created once for the type and reused by every context-help balloon.
        ''' </summary>
        Private Shared ReadOnly m_ContextHelpBoldFont As New Font("Tahoma", 8, FontStyle.Bold)

        ''' <summary>
        ''' Fills the single shared context-help balloon, creating it on first use. Help text that
        ''' starts with the RTF header is loaded as RTF; other text is loaded as plain text. Empty
        ''' help starts hidden, but the status lines and the hotkey line can still make the balloon
        ''' show.
        ''' </summary>
        Private Sub ShowContextHelp()
            If m_BalloonForm Is Nothing Then
                m_BalloonForm = New BalloonForm(m_Portal.Application, Me.GetIcon("Help"), 500)
            End If

            m_BalloonForm.Text = GetCaptionByKey("ContextHelp")
            Dim showBalloon As Boolean = True
            If m_CurrentContextHelp = "" Then
                m_BalloonForm.RTFBox.Text = ""
                showBalloon = False
            ElseIf m_CurrentContextHelp.StartsWith("{\rtf") Then
                m_BalloonForm.RTFBox.Rtf = m_CurrentContextHelp
            Else
                m_BalloonForm.RTFBox.Text = m_CurrentContextHelp
            End If
            ' Ensures one blank line between the help text and the status lines. Example: text
            ' whose last line is "Enter speed" gets two line breaks; text that already ends in an
            ' empty line gets one.
            If m_BalloonForm.RTFBox.TextLength > 0 Then
                Dim Lines As String() = m_BalloonForm.RTFBox.Lines
                If Lines(Lines.GetUpperBound(0)) <> "" Then
                    m_BalloonForm.RTFBox.AppendText(vbCrLf)
                End If
                m_BalloonForm.RTFBox.AppendText(vbCrLf)
            End If
            ' The caret is placed at the end with bullets off, so the appended lines do not
            ' inherit list formatting from the help text.
            m_BalloonForm.RTFBox.Select(m_BalloonForm.RTFBox.TextLength, 0)
            m_BalloonForm.RTFBox.SelectionBullet = False

            Dim standardFont As Font = m_BalloonForm.RTFBox.Font
            Dim boldFont As Font = m_ContextHelpBoldFont

            If TypeOf Me Is OblaTec.BW2Browser.Controls.InputControl Then
                ' For input controls the current caption replaces the generic "ContextHelp" title.
                m_BalloonForm.Text = CType(Me, InputControl).CurrentCaption
                Dim input As OblaTec.BW2Browser.Controls.InputControl = CType(Me, InputControl)
                If Not input.m_Prop Is Nothing Then
                    If Not input.m_Prop.m_Info Is Nothing Then
                        If input.m_Prop.m_Info.m_UniqueValue Then
                            'This writes the unique value status
                            Dim rtfstart As Integer
                            ' Each status line follows the same steps: record the start, append
                            ' the caption with a line break, select exactly the appended range,
                            ' then apply its font and color.
                            rtfstart = m_BalloonForm.RTFBox.TextLength
                            m_BalloonForm.RTFBox.AppendText(Me.GetCaptionByKey("UniqueValue") & vbCrLf)
                            m_BalloonForm.RTFBox.Select(rtfstart, m_BalloonForm.RTFBox.TextLength - rtfstart)
                            m_BalloonForm.RTFBox.SelectionFont = boldFont
                            m_BalloonForm.RTFBox.SelectionColor = Color.DarkRed
                            showBalloon = True
                        End If
                        If input.m_Prop.RequiresValue Then
                            Dim rtfstart As Integer
                            rtfstart = m_BalloonForm.RTFBox.TextLength
                            m_BalloonForm.RTFBox.AppendText(Me.GetCaptionByKey("RequiresValue") & vbCrLf)
                            m_BalloonForm.RTFBox.Select(rtfstart, m_BalloonForm.RTFBox.TextLength - rtfstart)
                            m_BalloonForm.RTFBox.SelectionFont = boldFont
                            m_BalloonForm.RTFBox.SelectionColor = Color.DarkRed
                            showBalloon = True
                        ElseIf input.m_Prop.RecommendedValue Then
                            Dim rtfstart As Integer
                            rtfstart = m_BalloonForm.RTFBox.TextLength
                            m_BalloonForm.RTFBox.AppendText(Me.GetCaptionByKey("RecommendedValue") & vbCrLf)
                            m_BalloonForm.RTFBox.Select(rtfstart, m_BalloonForm.RTFBox.TextLength - rtfstart)
                            m_BalloonForm.RTFBox.SelectionFont = boldFont
                            m_BalloonForm.RTFBox.SelectionColor = Color.DarkBlue
                            showBalloon = True
                        End If
                        If Not input.m_Prop.m_Info.m_Min = "" Then
                            Dim rtfstart As Integer
                            rtfstart = m_BalloonForm.RTFBox.TextLength
                            Dim caption As String = Me.GetCaptionByKey("MinValue")
                            m_BalloonForm.RTFBox.AppendText(caption & ": " & input.m_Prop.m_Info.m_Min & vbCrLf)
                            ' caption.Length + 1 selects the caption and its colon, so only that
                            ' label is colored and the value keeps the default color. Example: a
                            ' caption of length 3 colors 4 characters.
                            m_BalloonForm.RTFBox.Select(rtfstart, caption.Length + 1)
                            m_BalloonForm.RTFBox.SelectionFont = standardFont
                            m_BalloonForm.RTFBox.SelectionColor = Color.DarkRed
                            showBalloon = True
                        End If
                        If Not input.m_Prop.m_Info.m_Max = "" Then
                            Dim rtfstart As Integer
                            rtfstart = m_BalloonForm.RTFBox.TextLength
                            Dim caption As String = Me.GetCaptionByKey("MaxValue")
                            m_BalloonForm.RTFBox.AppendText(caption & ": " & input.m_Prop.m_Info.m_Max & vbCrLf)
                            m_BalloonForm.RTFBox.Select(rtfstart, caption.Length + 1)
                            m_BalloonForm.RTFBox.SelectionFont = standardFont
                            m_BalloonForm.RTFBox.SelectionColor = Color.DarkRed
                            showBalloon = True
                        End If
                        If Not input.m_Prop.m_Info.m_ContentType = Infos.PropertyInfo.ContentType.ctNormal Then
                            Dim rtfstart As Integer
                            rtfstart = m_BalloonForm.RTFBox.TextLength
                            ' The enum member's name is used as the caption key, so each content
                            ' type other than ctNormal needs a caption with that key.
                            m_BalloonForm.RTFBox.AppendText(Me.GetCaptionByKey(input.m_Prop.m_Info.m_ContentType.ToString) & vbCrLf)
                            m_BalloonForm.RTFBox.Select(rtfstart, m_BalloonForm.RTFBox.TextLength - rtfstart)
                            m_BalloonForm.RTFBox.SelectionFont = standardFont
                            m_BalloonForm.RTFBox.SelectionColor = Color.DarkGreen
                            showBalloon = True
                        End If
                    End If
                End If
            ElseIf TypeOf Me Is ICaptionControl Then
                m_BalloonForm.Text = CType(Me, ICaptionControl).CurrentCaption
            End If


            If Not Me.HotKey.GetString = "" Then
                ' The hotkey line is appended last and without a trailing line break.
                m_BalloonForm.RTFBox.AppendText(Me.GetCaptionByKey("Hotkey") & ": ")
                m_BalloonForm.RTFBox.AppendText("<" & Me.HotKey.GetString & ">")
                showBalloon = True
            End If


            ' The caret returns to the start, so the balloon displays from its first line.
            m_BalloonForm.RTFBox.Select(0, 0)

            ' The related control and the size are updated only when the balloon will be shown.
            If showBalloon Then
                m_BalloonForm.RelatedControl = Me
                m_BalloonForm.AdjustSize()
            End If

            ' The active form is captured before visibility changes, so focus can be returned to
            ' it. Showing context help closes any open message balloon.
            Dim ActForm As System.Windows.Forms.Form = System.Windows.Forms.Form.ActiveForm
            If showBalloon AndAlso Not m_BalloonBox Is Nothing Then
                m_BalloonBox.Close()
                m_BalloonBox = Nothing
            End If
            m_BalloonForm.Visible = showBalloon

            Me.OnShowContextHelp()
            ' Focus goes back to the previously active form unless that form was a balloon itself.
            If Not ActForm Is Nothing AndAlso Not TypeOf ActForm Is BalloonForm Then ActForm.Focus() 'keep the focus on the active form
        End Sub

        ''' <summary>
        ''' Closes and drops the shared instance; the next ShowContextHelp builds a new one.
        ''' </summary>
        Public Shared Sub HideContextHelp()
            If Not m_BalloonForm Is Nothing Then
                m_BalloonForm.Close()
                m_BalloonForm = Nothing
            End If
        End Sub
#End Region
#Region "Help Balloon Form"

        ''' <summary>
        ''' indicates whether control has an active balloon
        ''' </summary>
        Public Function HasBalloon(Optional ByVal UserObject As Object = Nothing) As Boolean
            ' True only when the message balloon is visible, belongs to this control, and was
            ' opened with the same user object, compared by reference. The default Nothing matches
            ' a balloon that was opened without a user object.
            Return (Not m_BalloonBox Is Nothing) AndAlso (m_BalloonBox.RelatedControl Is Me) AndAlso (m_BalloonBox.UserObject Is UserObject) AndAlso (m_BalloonBox.Visible)
        End Function


        Public Shared Sub HideBalloons(Optional ByVal control As Control = Nothing)
            ' Without an argument both balloons are closed. With a control, only the message
            ' balloon related to that control is closed, and context help stays open.
            If control Is Nothing Then
                HideContextHelp()
                If Not m_BalloonBox Is Nothing Then
                    m_BalloonBox.Close()
                    m_BalloonBox = Nothing
                End If
            Else
                If Not m_BalloonBox Is Nothing Then
                    If m_BalloonBox.RelatedControl Is control Then
                        m_BalloonBox.Close()
                        m_BalloonBox = Nothing
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' The icon name of the current message balloon; BalloonBox reuses the form only while the
        ''' same icon is requested.
        ''' </summary>
        Private Shared m_BalloonBoxIcon As String

        Public Function BalloonBox(ByVal text As String, Optional ByVal title As String = "", Optional ByVal icon As String = "msgbox2", Optional ByVal ReplaceTable As System.Collections.IDictionary = Nothing, Optional ByVal userobject As Object = Nothing) As BalloonForm

            ' Returns Nothing for a control that was never visible while its container is present
            ' and not in edit mode. In edit mode the balloon is shown anyway.
            If (Not m_OnceVisible) AndAlso Not (Me.Container Is Nothing) AndAlso (Not Me.Container.Editmode) Then
                Return Nothing
            End If

            Try
                If Not m_BalloonForm Is Nothing Then
                    HideContextHelp()
                End If

                If Not (ReplaceTable Is Nothing) Then
                    Dim myEntry As DictionaryEntry
                    For Each myEntry In ReplaceTable
                        ' Each "[{key}]" placeholder is replaced case-sensitively in both the text
                        ' and the title. Example: key "Tag" with value "P101" turns "Pump [{Tag}]
                        ' stopped" into "Pump P101 stopped".
                        Dim myPattern As String = "[{" & CType(myEntry.Key, String) & "}]"
                        If InStr(text, myPattern, CompareMethod.Binary) > 0 Then
                            text = Replace(text, myPattern, CType(myEntry.Value, String), , , CompareMethod.Binary)
                        End If
                        If InStr(title, myPattern, CompareMethod.Binary) > 0 Then
                            title = Replace(title, myPattern, CType(myEntry.Value, String), , , CompareMethod.Binary)
                        End If
                    Next
                End If


                ' A request with a different icon closes the old form and builds a new one;
                ' AutoClose is set only when the form is created.
                If Not m_BalloonBox Is Nothing AndAlso m_BalloonBoxIcon <> icon Then
                    m_BalloonBox.Close()
                    m_BalloonBox = Nothing
                End If
                If m_BalloonBox Is Nothing Then
                    m_BalloonBox = New BalloonForm(m_Portal.Application, Me.GetIcon(icon), 500)
                    m_BalloonBox.AutoClose = True
                    m_BalloonBoxIcon = icon
                End If

                Dim showBalloon As Boolean = True

                m_BalloonBox.RelatedControl = Me
                m_BalloonBox.UserObject = userobject
                m_BalloonBox.RTFBox.Text = text

                ' The title comes from the control caption, and a non-empty title argument
                ' overrides it. If neither applies, a reused form keeps its previous title.
                If TypeOf Me Is ICaptionControl Then m_BalloonBox.Text = CType(Me, ICaptionControl).CurrentCaption
                If Not title = "" Then
                    m_BalloonBox.Text = title
                End If
                m_BalloonBox.RTFBox.Select(0, 0)
                m_BalloonBox.AdjustSize()

                ' The active form is captured before the balloon becomes visible and gets focus
                ' back afterwards.
                Dim ActForm As System.Windows.Forms.Form = System.Windows.Forms.Form.ActiveForm
                m_BalloonBox.Visible = showBalloon
                If Not ActForm Is Nothing Then ActForm.Focus() 'keep the focus on the active form
                Return m_BalloonBox
            Catch
                ' Any failure closes and discards the balloon, and the function returns Nothing.
                If Not m_BalloonBox Is Nothing Then
                    m_BalloonBox.Close()
                End If
                m_BalloonBox = Nothing
            End Try
        End Function
#End Region

#End Region

#End Region

#End Region

#Region "Userconfiguration"

        Protected Overridable ReadOnly Property UserSettings() As IUserSetting
            Get
                ' Settings come from the container's data provider, so they are shared with the
                ' other controls served by that provider.
                Return Me.Container.ControlDataProvider.UserSettings
            End Get
        End Property

        ''' <summary>
        ''' Save user settings after editmode must be called by the overridden implementation.
        ''' </summary>
        Friend Sub CallSaveUserSettings()
            ' Lets code outside the subclass trigger the save hook; edit-mode entry also calls it
            ' directly.
            Me.OnSaveUserSettings()
        End Sub

        Protected Overridable Sub OnSaveUserSettings()
        End Sub

        Protected Overridable Sub OnLoadUserSettings()
        End Sub
#End Region

#Region "Move event"

        ''' <summary>
        ''' Reentrancy flag for BeforeOnResize; only resizing has this guard, moving does not.
        ''' </summary>
        Private m_InResize As Boolean

        Private Sub BeforeOnResize(ByRef rPosition As Point, ByRef rSize As Size)
            ' Runs only after the control reaches the Created state. A resize started by a handler
            ' inside this block is ignored, and the Finally clears the flag even if the event
            ' throws.
            If m_ControlInitState >= ControlInitState.Created AndAlso (Not m_InResize) Then
                m_InResize = True
                Try
                If Not m_InhibitRaiseEvents Then
                    ' The event and the hook both receive the position and size ByRef, so any
                    ' change they make flows back to the caller.
                    RaiseEvent Resize(Me, rPosition, rSize)
                End If
                Try
                    Me.OnResize(rPosition, rSize)
                Catch ex As Exception
                    Me.TraceError(ex)
                End Try
                Finally
                    m_InResize = False
                End Try
            End If
        End Sub

        Private Sub BeforeOnMove(ByRef rPosition As Point, ByRef rSize As Size)
            ' Same order as BeforeOnResize: the event unless inhibited, then the traced hook, with
            ' the values passed ByRef. There is no reentrancy flag here.
            If m_ControlInitState >= ControlInitState.Created Then
                If Not m_InhibitRaiseEvents Then
                    RaiseEvent Move(Me, rPosition, rSize)
                End If
                Try
                    Me.OnMove(rPosition, rSize)
                Catch ex As Exception
                    Me.TraceError(ex)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Resize event handler
        ''' </summary>
        ''' <param name="rPosition"></param>
        ''' <param name="rSize"></param>
        Protected Overridable Sub OnResize(ByRef rPosition As Point, ByRef rSize As Size)
        End Sub

        Protected Overridable Sub OnMove(ByRef rPosition As Point, ByRef rSize As Size)
        End Sub
#End Region

#Region "Edit mode"
        Private Sub m_Container_EnterEditmode() Handles m_Container.EnterEditmode
            ' A control hidden with rearrangement is shown again, so it can be edited in edit
            ' mode.
            If m_hiddenWithRearrange Then
                Me.SetVisibleWithRearrange(True)
            End If

            'if not visible it has never been refreshed, so requeue invalidatedisplay

            If Not m_Visible Then Me.Refresh()

            'Set the control to inactive when editmode becomes active
            If Me.Active Then
                'The focuscontrol is set to nothing to avoid the OnDeActivate triggered items who may use the container values and may cause an error message.
                Me.Container.Host.ActiveControl = Nothing
            End If

            ' User settings are saved on every entry into edit mode, before OnEnterEditmode runs.
            Me.OnSaveUserSettings()
            Me.OnEnterEditmode()
        End Sub
        Protected Overridable Sub OnEnterEditmode()
        End Sub

        Private Sub m_Container_LeaveEditmode() Handles m_Container.LeaveEditmode
            ' The size reached during editing becomes the new OriginalSize baseline.
            Me.OriginalSize = Me.Size
            Me.OnLeaveEditmode()

        End Sub

        Protected Overridable Sub OnLeaveEditmode()
        End Sub
#End Region

#Region "HotKey Press"
        ''' <summary>
        ''' returns the hotkey of that control
        ''' </summary>
        Friend ReadOnly Property HotKey() As HotKey
            Get
                Return m_HotKey
            End Get
        End Property

        ''' <summary>
        ''' hotkeys the control
        ''' </summary>
        Friend Sub HotKeyPressed()
            If TypeOf m_Container Is Container Then
                Dim Con As Container = CType(m_Container, Container)
                ' The hotkey is ignored when the container is collapsed or hidden, or shows
                ' another page. Example: a control on page 2 while ActivePage is 1 does nothing.
                If (Not Con.Expanded) OrElse (Not Con.Visible) OrElse m_PageNo <> Con.ActivePage Then Exit Sub
            End If
            Try
                Me.OnHotKeyPressed()
            Catch ex As Exception
                Me.TraceError(ex)
            End Try
        End Sub

        ''' <summary>
        ''' overwrite to specify specific handling of hotkey press
        ''' </summary>
        Protected Overridable Sub OnHotKeyPressed()
            'clicking on a hotkey always forces focus
            Me.Container.Host.ActiveControl = Me
            ' Makes this control both the host's active control and the host-wide focus control,
            ' then brings its container to the top.
            FormHost.FocusControl = Me
            'moving the container to top
            Me.MyContainerToTop()

        End Sub

        Private Sub MyContainerToTop()
            ' Only a Container owner can be brought to the top; other owners are left unchanged.
            If TypeOf m_Container Is Container Then
                CType(m_Container, Container).ToTop()
            End If
        End Sub

#End Region

#Region "Edit item Tree"

#End Region

#Region "Implementation of IEditable"

        Friend Function GetEditItemGUID() As String Implements IEditable.GetEditItemGUID
            ' Reads the overridable property rather than the field, so an override of EditItemGUID
            ' also decides what IEditable reports.
            Return EditItemGUID
        End Function

        Public Overridable Property EditItemGUID() As String
            Get
                Return m_EditItemGUID
            End Get
            Set(ByVal value As String)
                m_EditItemGUID = value
            End Set
        End Property

#End Region
    End Class

End Namespace
