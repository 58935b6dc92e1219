' Shows a skinned dialog with a prompt, an optional icon and a row of buttons, and records which
' button ended it. Init runs InternalInit, which builds the picture box and control container that
' hold the buttons, then picks the icon. InitInfoBox is meant to follow; it sizes the window from
' the measured prompt and the button row. Resize lays out the content rectangle and centres the
' buttons. Clicks and the Escape, Ctrl-Enter and Numpad minus keys lead to ButtonEventHandler or a
' button click, which sets m_Result and closes the form. Window messages keep the owner's
' inactive-form effect in step with this box.
#Region " Imports "

Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Interfaces

#End Region

Namespace Forms

#Region " MessageBox "

    Friend Class MessageBox : Inherits WindowsForm : Implements IMessageBox

#Region " Declarations "

        ''' <summary>
        ''' Strip along the bottom of the client area that hosts the buttons; declared WithEvents so
        ''' its Paint event is handled below.
        ''' </summary>
        Private WithEvents m_PicContainer As BW2PictureBox
        Private m_Container As ControlContainer
        Private m_BItem As BusinessItem
        Private m_Host As FormHost
        ''' <summary>
        ''' Starts as a one-element array holding Nothing until AddButtons resizes it to one slot
        ''' per caption; Dispose empties it.
        ''' </summary>
        Private m_Buttons(0) As Control
        ''' <summary>
        ''' Client area inset by 10 pixels on each side and recomputed on every resize; the prompt
        ''' and icon are drawn inside it.
        ''' </summary>
        Private m_ContentRect As Rectangle
        ''' <summary>
        ''' Gap in pixels between neighbouring buttons, also used as the margin when the window is
        ''' sized.
        ''' </summary>
        Private m_DistBetween As Integer = 4
        Private m_CurrentPrompt As String
        Private m_CurrentTitle As String
        Private m_IconKey As String
        Private m_Style As MessageBoxButtonStyle = MessageBoxButtonStyle.OKOnly
        Protected m_Result As MessageBoxButton
        Private m_ButtonCaptions() As String
        ''' <summary>
        ''' Starts at 80 as the minimum width; AddButtons raises it to the widest preferred button
        ''' width so that all buttons share one width.
        ''' </summary>
        Private m_ButtonWidth As Integer = 80
        Private m_ButtonHeight As Integer
        Private m_TotalButtonWidth As Integer
        Private m_KeyPressed As Boolean = False
        ''' <summary>
        ''' Set by GetCaptions for the two styles whose default is the second button; it drives tab
        ''' order and initial focus in AddButtons.
        ''' </summary>
        Private m_Reverse As Boolean = False
        Private m_AvailableInactiveEffect As Boolean = False
        ''' <summary>
        ''' Set when WM_CLOSE arrives, so a deactivation during closing does not show the owner's
        ''' effect again.
        ''' </summary>
        Private m_IsClosing As Boolean = False

#End Region

#Region " Private Methods "

        ''' <summary>
        ''' Stores the inputs, sets up the dialog window, creates the picture box and its control
        ''' container, hooks button events and adds the buttons. m_BItem is assigned first because
        ''' the colour lookup, the container and the buttons all go through its Application. The
        ''' event handler is attached before AddButtons so every button created in the container
        ''' reports its clicks. The 300 x 120 size is only a starting size; InitInfoBox replaces it.
        ''' </summary>
        Private Sub InternalInit(ByVal BItem As BusinessItem, ByVal CurrentPrompt As String, ByVal CurrentTitle As String, ByVal ButtonStyle As MessageBoxButtonStyle, Optional ByVal ButtonCaptions() As String = Nothing)
            m_BItem = BItem
            m_CurrentPrompt = CurrentPrompt
            m_CurrentTitle = CurrentTitle
            m_ButtonCaptions = ButtonCaptions

            Me.SetOpacityEffect()

            Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
            SetStyle(System.Windows.Forms.ControlStyles.ResizeRedraw, True)

            Me.TopLevel = True
            Me.ShowInTaskbar = True

            m_PicContainer = New BW2PictureBox
            Me.Controls.Add(m_PicContainer)
            m_PicContainer.Visible = True
            m_PicContainer.BackColor = m_BItem.Application.CurrentStyle.Colors.GetColor("Surface")

            m_Container = New ControlContainer(m_PicContainer, Nothing, m_BItem.Application)
            m_Host = New FormHost(m_Container, m_BItem)

            AddHandler m_Container.ControlEvent, AddressOf ButtonEventHandler

            ' Creates the window before the buttons are added and given focus.
            Me.CreateControl()

            Me.AddButtons(ButtonStyle)

            Me.Size = New Size(300, 120)
            Me.StartPosition = Windows.Forms.FormStartPosition.CenterScreen

            Me.Focus()

        End Sub

        Public Sub Init(ByVal businessItem As BusinessItem, ByVal message As String, ByVal title As String, ByVal style As MessageBoxStyle, ByVal buttonStyle As MessageBoxButtonStyle, Optional ByVal buttonCaptions() As String = Nothing) Implements IMessageBox.Init
            ' InternalInit runs first so the buttons exist before the icon is chosen.
            Me.InternalInit(businessItem, message, title, buttonStyle, buttonCaptions)
            Dim iconKey As String

            ' Any failure while fetching or cloning the icon is only written to the console. The
            ' form then keeps its default icon and m_IconKey stays unset, so no image is drawn
            ' beside the prompt.
            Try
                Select Case style
                    Case MessageBoxStyle.Critical
                        iconKey = "msgbox4"
                    Case MessageBoxStyle.Exclamation
                        iconKey = "msgbox1"
                    Case MessageBoxStyle.Information
                        iconKey = "msgbox2"
                    Case MessageBoxStyle.Question
                        iconKey = "msgbox3"
                End Select

                ' The clone gives the form its own Icon instance, separate from the one held by
                ' the image store.
                Me.Icon = CType(Portal.CurrentInstance.Images.GetIcon(iconKey).Clone(), Icon)

                m_IconKey = iconKey
            Catch ex As ObjectDisposedException
                Console.WriteLine("Icon disposed")
            Catch ex As Exception
                Console.WriteLine("Icon error")
            End Try

        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' Errors during teardown are skipped so the remaining disposal steps and the base
            ' Dispose still run.
            On Error Resume Next

            If disposing Then
                If Not m_Container Is Nothing Then m_Container.Dispose()
                If Not m_PicContainer Is Nothing Then m_PicContainer.Dispose()
                m_Container = Nothing
                m_PicContainer = Nothing

                Dim ctrl As Control
                For Each ctrl In m_Buttons
                    If Not ctrl Is Nothing Then
                        ctrl.Dispose()
                    End If
                Next ctrl

                ' Leaves an empty array whose upper bound is -1, so later loops over m_Buttons do
                ' nothing instead of touching disposed buttons.
                ReDim m_Buttons(-1)
            End If

            MyBase.Dispose(disposing)

        End Sub

        ''' <summary>
        ''' Sizes the window to fit the prompt, the button row and the icon. The resize handler runs
        ''' first so the picture box already has the button height used below. Example: two buttons
        ''' 80 wide with a gap of 4 need (84 x 2) + 8 = 176. A prompt 250 wide wins, and a 32-pixel
        ''' icon gives a width of 250 + 32 + 28 = 310. The height is the prompt height plus the
        ''' button strip plus 78.
        ''' </summary>
        Public Overridable Sub InitInfoBox() Implements IMessageBox.InitInfoBox
            MessageBox_Resize(Me, New EventArgs)

            Dim Size As SizeF

            Dim Graphics As Graphics
            Try
                Graphics = CreateGraphics()
                Size = Me.Skin.FormSkin.MeasureString(Graphics, m_CurrentPrompt)
            Finally
                Graphics.Dispose()
            End Try

            ' Width the button row needs, including a margin on both sides.
            Dim Width As Integer = ((m_ButtonWidth + m_DistBetween) * m_Buttons.Length) + (2 * m_DistBetween)
            Width = Math.Max(CType(Size.Width, Integer), Width)

            Dim IconSize As Size
            ' Without a skin image for the key, IconSize stays empty and adds nothing to the
            ' width.
            If Me.Skin.ControlSkin.HasImage(m_IconKey) Then
                IconSize = Me.Skin.ControlSkin.GetImage(m_IconKey).Size
            End If

            Me.Size = New Size(Width + IconSize.Width + 28, CType(Size.Height, Integer) + m_PicContainer.Height + 78)

        End Sub

        ''' <summary>
        ''' Hides the application menu when this box is activated and keeps the box in front.
        ''' </summary>
        Private Sub MessageBox_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
            On Error Resume Next

            If BW2Browser.Application.m_Menu IsNot Nothing Then
                BW2Browser.Application.m_Menu.Hide()
            End If

            Me.BringToFront()
            Me.Focus()

        End Sub

        ''' <summary>
        ''' Keeps the box above other windows even after it loses activation.
        ''' </summary>
        Private Sub MessageBox_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
            On Error Resume Next

            Me.BringToFront()

        End Sub

        ''' <summary>
        ''' Intercepts close, activation and show messages to track closing and drive the owner's
        ''' effect; each handler still passes the message on to the base class.
        ''' </summary>
        Protected Overrides Sub WndProc(ByRef m As Message)
            Select Case m.Msg
                Case NativeMethods.WM_CLOSE
                    WmClose(m)

                Case NativeMethods.WM_ACTIVATE
                    WmActivate(m)

                Case NativeMethods.WM_SHOWWINDOW
                    WmShowWindow(m)

                Case Else
                    MyBase.WndProc(m)

            End Select
        End Sub

        Private Sub WmClose(ByRef msg As Message)
            m_IsClosing = True
            MyBase.WndProc(msg)
        End Sub

        ''' <summary>
        ''' The low word of wParam is the activation state, where 0 means the window is being
        ''' deactivated, and the high word is non-zero when the window is minimized. Only a plain
        ''' deactivation shows the owner's effect, and not while closing; activation or a minimized
        ''' state hides it.
        ''' </summary>
        Private Sub WmActivate(ByRef msg As Message)
            Dim wordLo As Long = NativeMethods.GetLoWord(CInt(msg.WParam))
            Dim wordHi As Long = NativeMethods.GetHiWord(CInt(msg.WParam))

            If wordLo = 0 AndAlso wordHi = 0 Then
                SetAvailabilityEffect(True)
                SetEffect(Not m_IsClosing)
            Else
                SetAvailabilityEffect(True)
                SetEffect(False)
            End If

            MyBase.WndProc(msg)
        End Sub

        Private Sub WmShowWindow(ByRef msg As Message)
            ' A wParam of 0 means the window is being hidden, so the owner may show its effect
            ' again; while this box is shown, the owner may not.
            If CInt(msg.WParam) = 0 Then
                SetAvailabilityEffect(True)
            Else
                SetAvailabilityEffect(False)
            End If
            MyBase.WndProc(msg)
        End Sub

        ''' <summary>
        ''' Changes the owner only when the inactive-form effect is in use,
        ''' m_AvailableInactiveEffect is off and the owner is a WindowsForm; otherwise nothing
        ''' happens. SetEffect applies the same guard.
        ''' </summary>
        Private Sub SetAvailabilityEffect(ByVal value As Boolean)
            If UseInactiveFormEffect AndAlso (Not m_AvailableInactiveEffect) AndAlso _
                   Owner IsNot Nothing AndAlso TypeOf (Owner) Is WindowsForm Then
                DirectCast(Owner, WindowsForm).CanShowEffect = value
            End If
        End Sub

        Private Sub SetEffect(ByVal value As Boolean)
            If UseInactiveFormEffect AndAlso (Not m_AvailableInactiveEffect) AndAlso _
                   Owner IsNot Nothing AndAlso TypeOf (Owner) Is WindowsForm Then
                If value Then
                    DirectCast(Owner, WindowsForm).ShowEffect()
                Else
                    DirectCast(Owner, WindowsForm).HideEffect()
                End If
            End If
        End Sub

#End Region

#Region " Internal Properties "

        Friend ReadOnly Property Rectangle() As Rectangle
            Get
                Return m_ContentRect
            End Get
        End Property

        Friend ReadOnly Property CurrentPrompt() As String
            Get
                Return m_CurrentPrompt
            End Get
        End Property

        Friend ReadOnly Property BusinessItem() As BusinessItem
            Get
                Return m_BItem
            End Get
        End Property

        Friend ReadOnly Property ControlContainer() As ControlContainer
            Get
                Return m_Container
            End Get
        End Property

#End Region

#Region " Protected Properties "

        ''' <summary>
        ''' Reports the current size, so the host's minimum always matches whatever size the box
        ''' has.
        ''' </summary>
        Protected Overrides ReadOnly Property MinSizeHost() As Size
            Get
                Return Me.Size
            End Get
        End Property

#End Region

#Region " Protected Methods "

        ''' <summary>
        ''' Recomputes the skinned window shape for the new size; a borderless window keeps its
        ''' current region.
        ''' </summary>
        Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
            If FormBorderStyle <> Windows.Forms.FormBorderStyle.None Then
                Me.Region = Me.Skin.FormSkin.GetWindowRegion(Me.Width, Me.Height, Windows.Forms.FormWindowState.Normal)
            End If
            MyBase.OnResize(e)
        End Sub

        ''' <summary>
        ''' Paints the skin background over the whole client area, then the prompt and icon inside
        ''' m_ContentRect. It is Overridable so derived boxes can draw more.
        ''' </summary>
        Protected Overridable Sub OnRefreshBox(ByVal Draw As Drawing)
            Me.Skin.FormSkin.DrawBackground(Draw.GetGraphics, New Rectangle(New Point, ClientSize), New Rectangle(New Point, ClientSize), New Point(0, 0))
            Me.Skin.FormSkin.DrawTextAndImage(Draw.GetGraphics, m_ContentRect, m_CurrentPrompt, m_IconKey)
        End Sub

        ''' <summary>
        ''' Empty hook, called after every layout pass with the content rectangle, where derived
        ''' boxes can position extra content.
        ''' </summary>
        Protected Overridable Sub OnResizeBox(ByVal Location As Point, ByVal Size As Size)
        End Sub

        ''' <summary>
        ''' Lays out the content rectangle and the button strip, then centres the buttons
        ''' horizontally in the strip. Example: a strip 280 wide with two buttons of 80 and a gap of
        ''' 4 needs 164, so x = 140 - 82 = 58 and the buttons sit at 58 and 142. Exceptions are
        ''' ignored, such as the one raised by the Nothing placeholder in m_Buttons before
        ''' AddButtons has run.
        ''' </summary>
        Private Sub MessageBox_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
            Try
                m_ContentRect = New Rectangle(10, 10, ClientSize.Width - 20, ClientSize.Height - 20)

                ' The strip sits 10 pixels above the bottom edge and is exactly one button high.
                m_PicContainer.Location = New Point(10, ClientSize.Height - m_ButtonHeight - 10)
                m_PicContainer.Size = New System.Drawing.Size(ClientSize.Width - 20, m_ButtonHeight)

                Dim x As Integer = (m_PicContainer.ClientSize.Width / 2) - ((m_Buttons.Length * m_ButtonWidth + (m_Buttons.Length - 1) * m_DistBetween) / 2)
                Dim i As Integer
                For i = 0 To m_Buttons.GetUpperBound(0)
                    m_Buttons(i).Position = New Point(i * (m_ButtonWidth + m_DistBetween) + x, 0)
                    m_Buttons(i).ProcessVisibility()
                Next i

                OnResizeBox(m_ContentRect.Location, m_ContentRect.Size)
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Paints through a Drawing session on the event's Graphics. EndSession runs even if
        ''' OnRefreshBox throws, and all errors are ignored.
        ''' </summary>
        Private Sub MessageBox_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
            Try
                Dim Draw As New Drawing(m_BItem.Application.CurrentStyle.Colors.GetColor("Surface"))
                Draw.UseMemBitmap = False
                Try
                    Draw.StartSession(e.Graphics, New Point(0, 0), ClientSize)
                    OnRefreshBox(Draw)
                Finally
                    Draw.EndSession()
                End Try
            Catch
            End Try
        End Sub

        Private Sub PicContainer_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles m_PicContainer.Paint
            ' Draws the form background offset by the strip's location so the strip matches the
            ' form behind it.
            Me.Skin.FormSkin.DrawBackground(e.Graphics, New Rectangle(New Point, ClientSize), e.ClipRectangle, m_PicContainer.Location)
        End Sub

        ''' <summary>
        ''' Routes key presses to hot keys and the focused control, but only when this box is the
        ''' active form and a container is active. With a focused FormHost, that host checks hot
        ''' keys; otherwise the focused control's container host does, and this box's host is the
        ''' fallback. When no hot key consumes the key, it goes to the focused control, or to this
        ''' box's host when nothing has focus.
        ''' </summary>
        Private Sub BW2Form_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
            Try
                If Not Object.ReferenceEquals(Me, ActiveForm) Then Return
                Dim Container As ControlContainer
                If FormHost.ActiveContainer IsNot Nothing Then Container = FormHost.ActiveContainer
                If Container Is Nothing Then Return

                If Not FormHost.FocusControl Is Nothing Then
                    If TypeOf FormHost.FocusControl Is FormHost Then
                        If Not CType(FormHost.FocusControl, FormHost).CheckHotKey(e.KeyCode, e.Control, e.Shift, e.Alt) Then
                            FormHost.FocusControl.KeyDown(CInt(e.KeyCode), e.Control, e.Shift, e.Alt)
                        End If
                    ElseIf Not FormHost.FocusControl.Container.Host Is Nothing Then
                        If Not FormHost.FocusControl.Container.Host.CheckHotKey(e.KeyCode, e.Control, e.Shift, e.Alt) Then
                            FormHost.FocusControl.KeyDown(CInt(e.KeyCode), e.Control, e.Shift, e.Alt)
                        End If
                    Else
                        If Not CType(sender, MessageBox).m_Host.CheckHotKey(e.KeyCode, e.Control, e.Shift, e.Alt) Then
                            FormHost.FocusControl.KeyDown(CInt(e.KeyCode), e.Control, e.Shift, e.Alt)
                        End If
                    End If

                Else
                    If Not CType(sender, MessageBox).m_Host.CheckHotKey(e.KeyCode, e.Control, e.Shift, e.Alt) Then
                        CType(sender, MessageBox).m_Host.KeyDown(CInt(e.KeyCode), e.Control, e.Shift, e.Alt)
                    End If

                End If


            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' This box's host sees the key release first. Only when the host does not handle it is the
        ''' focused control asked, and its answer sets e.Handled.
        ''' </summary>
        Private Sub BW2Form_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
            Try
                If FormHost.ActiveContainer IsNot Nothing Then
                    Dim Container As ControlContainer = FormHost.ActiveContainer
                End If

                If Not m_Host.KeyUp(CInt(e.KeyCode), e.Control, e.Shift, e.Alt) Then
                    If Not FormHost.FocusControl Is Nothing Then
                        e.Handled = FormHost.FocusControl.KeyUp(CInt(e.KeyCode), e.Control, e.Shift, e.Alt)
                    End If
                Else
                    e.Handled = True
                End If

            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Holds the dialog's keyboard shortcuts; it runs alongside BW2Form_KeyDown on the same
        ''' KeyDown event.
        ''' </summary>
        Private Sub MessageBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
            Try
                If e.KeyValue = 27 Then 'escape
                    ' For these styles Escape clicks the last button: Cancel where the style has
                    ' one, otherwise OK for OKOnly.
                    If m_Style = MessageBoxButtonStyle.OKOnly OrElse _
                       m_Style = MessageBoxButtonStyle.OKCancel OrElse _
                       m_Style = MessageBoxButtonStyle.OkCancel_DefaultCancel OrElse _
                       m_Style = MessageBoxButtonStyle.YesNoCancel OrElse _
                       m_Style = MessageBoxButtonStyle.YesNoCancelYesToAllNoToAll Then
                        m_Result = MessageBoxButton.Cancel
                        e.Handled = True
                        CType(m_Buttons(m_Buttons.GetUpperBound(0)), Button).DoClick()
                    ElseIf m_Style = MessageBoxButtonStyle.YesNo Then
                        m_Result = MessageBoxButton.No
                        e.Handled = True
                        CType(m_Buttons(m_Buttons.GetUpperBound(0)), Button).DoClick()
                    Else
                        ' Remaining styles, such as YesNoCancel_DefaultNo, look up the button
                        ' whose caption key is cancel.
                        Dim i As Integer
                        For i = 0 To m_Buttons.GetUpperBound(0)
                            If CType(m_Buttons(i), Button).CaptionKey.ToLower(Globalization.CultureInfo.InvariantCulture) = "cancel" Then
                                m_Result = MessageBoxButton.Cancel
                                CType(m_Buttons(i), Button).DoClick()
                                e.Handled = True
                            End If
                        Next i
                    End If

                ElseIf e.KeyValue = 109 Then 'Numpad -
                    ' Clicks the button whose caption key is no, if the style has one.
                    Dim i As Integer
                    For i = 0 To m_Buttons.GetUpperBound(0)
                        If CType(m_Buttons(i), Button).CaptionKey.ToLower(Globalization.CultureInfo.InvariantCulture) = "no" Then
                            m_Result = MessageBoxButton.Cancel
                            CType(m_Buttons(i), Button).DoClick()
                            e.Handled = True
                        End If
                    Next i

                ElseIf e.KeyValue = 13 AndAlso e.Control Then 'Ctrl-Enter (= OK or Yes)
                    ' Clicks each button whose caption key is yes or ok; at most one matches in
                    ' the built-in caption sets.
                    Dim i As Integer
                    For i = 0 To m_Buttons.GetUpperBound(0)
                        Dim Button As Button = CType(m_Buttons(i), Button)
                        If Button.CaptionKey.ToLower(Globalization.CultureInfo.InvariantCulture) = "yes" OrElse _
                           Button.CaptionKey.ToLower(Globalization.CultureInfo.InvariantCulture) = "ok" Then
                            Button.DoClick()
                            e.Handled = True
                        End If
                        Button = Nothing
                    Next i

                ElseIf e.KeyValue = 39 OrElse e.KeyValue = 40 Then 'Right -> || Down ->
                    ' Arrow keys only move focus among this box's own buttons.
                    If FormHost.FocusControl IsNot Nothing AndAlso FormHost.FocusControl.Container Is m_Container Then
                        FormHost.FocusControl.GotoNextTab()
                    End If

                ElseIf e.KeyValue = 37 OrElse e.KeyValue = 38 Then 'Left <- || Up <-
                    If FormHost.FocusControl IsNot Nothing AndAlso FormHost.FocusControl.Container Is m_Container Then
                        FormHost.FocusControl.GotoPreviousTab()
                    End If
                End If

            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Moves focus to a button whose displayed caption starts with the typed character,
        ''' ignoring case. When several match, the last one in the array receives focus last.
        ''' </summary>
        Private Sub MessageBox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
            Try

                Dim i As Integer

                For i = 0 To m_Buttons.GetUpperBound(0)
                    If CType(m_Buttons(i), Button).CurrentCaption.StartsWith(e.KeyChar.ToString(), System.StringComparison.InvariantCultureIgnoreCase) Then
                        CType(m_Buttons(i), Button).SetFocus()
                    End If
                Next i
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Maps m_Style to the caption keys of its buttons in display order and sets m_Reverse for
        ''' the two styles that default to the second button. Any other style returns Nothing.
        ''' ButtonEventHandler calls this again to map a clicked button back to its key, relying on
        ''' the same order.
        ''' </summary>
        Private Function GetCaptions() As String()
            m_Reverse = False

            Select Case m_Style
                Case MessageBoxButtonStyle.OKOnly
                    Return New String() {"ok"}

                Case MessageBoxButtonStyle.OKCancel
                    Return New String() {"ok", "cancel"}

                Case MessageBoxButtonStyle.OkCancel_DefaultCancel
                    m_Reverse = True
                    Return New String() {"ok", "cancel"}

                Case MessageBoxButtonStyle.YesNo
                    Return New String() {"yes", "no"}

                Case MessageBoxButtonStyle.YesNoCancel
                    Return New String() {"yes", "no", "cancel"}

                Case MessageBoxButtonStyle.YesNoCancel_DefaultNo
                    m_Reverse = True
                    Return New String() {"yes", "no", "cancel"}

                Case MessageBoxButtonStyle.YesNoCancelYesToAllNoToAll
                    Return New String() {"yes", "yes to all", "no", "no to all", "cancel"}

            End Select
            Return Nothing
        End Function

        ''' <summary>
        ''' Creates one button per caption key and sets its tab order and caption. It then gives all
        ''' buttons the width and height of the largest one and focuses the default button.
        ''' </summary>
        Private Sub AddButtons(ByVal Style As MessageBoxButtonStyle)
            m_Style = Style

            Dim captions() As String = Me.GetCaptions()

            ReDim m_Buttons(captions.GetUpperBound(0))
            Dim i As Integer
            For i = 0 To captions.GetUpperBound(0)
                Dim Button As Button = m_BItem.Application.Controls.CreateInstance("Button", m_Container)
                Button.Name = captions(i)

                ' Reversed styles swap the first two tab stops. Example for YesNoCancel_DefaultNo:
                ' yes gets 2, no gets 1 and cancel keeps 3.
                If Not m_Reverse OrElse i >= 2 Then
                    Button.TabIndex = i + 1
                ElseIf i = 0 Then
                    Button.TabIndex = 2
                ElseIf i = 1 Then
                    Button.TabIndex = 1
                End If

                Button.TabStop = True
                m_Container.Add(Button)

                ' A supplied caption replaces the text of the button at the same index; otherwise
                ' the caption key sets the text.
                If Not m_ButtonCaptions Is Nothing AndAlso i < m_ButtonCaptions.Length Then
                    Button.CurrentCaption = m_ButtonCaptions(i)
                Else
                    Button.CaptionKey = captions(i)
                End If

                ' Shrinking the button to 10 x 10 and refreshing it before asking for the
                ' preferred size lets the button report the size it needs.
                Button.Size = New Size(10, 10)
                Button.Refresh()
                Button.Size = Button.GetPreferredSize()
                m_ButtonHeight = Math.Max(m_ButtonHeight, Button.Size.Height)
                m_ButtonWidth = Math.Max(m_ButtonWidth, Button.Size.Width)

                m_Buttons(i) = Button
            Next i

            ' A second pass gives every button the final common size, which is known only after
            ' all buttons have been measured.
            For i = 0 To captions.GetUpperBound(0)
                m_Buttons(i).Size = New System.Drawing.Size(m_ButtonWidth, m_ButtonHeight)
                m_Buttons(i).Refresh()
            Next i

            ' The default button is the second one for reversed styles (cancel or no), otherwise
            ' the first.
            Dim ctrl As Control = m_Buttons(CType(IIf(m_Reverse, 1, 0), Integer))
            ctrl.Container.Focus()
            ctrl.SetFocus()

        End Sub

        ''' <summary>
        ''' Handles Click events from the container. It finds the clicked button's index, maps its
        ''' caption key to a MessageBoxButton and closes the form. A sender not found among the
        ''' buttons counts as cancel.
        ''' </summary>
        Private Sub ButtonEventHandler(ByVal sender As Control, ByVal Args As ControlEventArg)

            If Args.Name = "Click" Then
                Dim captions() As String = Me.GetCaptions()
                Dim Result As String = "cancel"
                Dim i As Integer
                For i = 0 To captions.GetUpperBound(0)
                    If sender Is m_Buttons(i) Then Result = captions(i)
                Next i

                Select Case Result
                    Case "yes"
                        m_Result = MessageBoxButton.Yes

                    Case "no"
                        m_Result = MessageBoxButton.No

                    Case "cancel"
                        m_Result = MessageBoxButton.Cancel

                    Case "ok"
                        m_Result = MessageBoxButton.OK

                    Case "yes to all"
                        m_Result = MessageBoxButton.YesToAll

                    Case "no to all"
                        m_Result = MessageBoxButton.NoToAll
                End Select

                Me.Close()
            End If

        End Sub

#End Region

#Region " Public Properties "

        ''' <summary>
        ''' Holds the last value set by a button or key; it stays at the enum's default until then.
        ''' </summary>
        Public ReadOnly Property Result() As MessageBoxButton Implements IMessageBox.Result
            Get
                Return m_Result
            End Get
        End Property

        Public ReadOnly Property Instance() As System.Windows.Forms.Form Implements IMessageBox.Instance
            Get
                Return Me
            End Get
        End Property

#End Region

    End Class

#End Region

End Namespace
