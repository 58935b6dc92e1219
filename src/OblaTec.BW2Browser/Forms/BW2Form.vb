' Hosts a business item in a skinned top-level window. The constructor resolves a data provider
' and builds a ControlContainer over m_picMain. It then adds an ExtendedFormHost that fills the
' container. Keyboard, Alt, mouse-wheel, activation and closing events go through the shared
' FormHost state (ActiveContainer, FocusControl, m_MouseOverControl). Key handlers walk from the
' focused container up the host chain to an ExtendedFormHost and act only when that host's m_Form
' is this window. Work-area changes are debounced by a timer before the window is re-maximized.
' Design style changes recolor and re-lay out the window.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Global
Imports OblaTec.BW2Global.API

Namespace Forms
Partial Public Class BW2Form
    Inherits WindowsForm

#Region " Private Member"
    ''' <summary>
    ''' Created in the constructor and used without null checks by painting, key, activation,
    ''' closing and sizing code. It also keeps the user position and size and the minimum form size.
    ''' </summary>
    Protected m_Host As ExtendedFormHost
    ''' <summary>
    ''' Wraps m_picMain and holds m_Host as its only child, added in the constructor.
    ''' </summary>
    Private m_MainContainer As ControlContainer
    ''' <summary>
    ''' Drawing helper for m_picMain_Paint. It is Nothing until late in the constructor, which is
    ''' why SetColors checks it.
    ''' </summary>
    Private m_Draw As Drawing
    Private m_SizeEnabledHorizontal As FormSizeDirection
    Private m_SizeEnabledVertical As FormSizeDirection
    Private m_FormSizing As Boolean
    Private m_SizeBase As Point
    Private m_SizeEdge As Integer = 10
    ''' <summary>
    ''' Last "Surface" color applied by SetColors to the drawer, the picture box, the form and the
    ''' form skin.
    ''' </summary>
    Private m_SurfaceColor As Color
    ''' <summary>
    ''' Backing field for TitleIcon, set from the cloned picture icon in the constructor or by the
    ''' setter.
    ''' </summary>
    Private m_IconTitle As System.Drawing.Icon
    ''' <summary>
    ''' Re-entrancy guard so that Arrange and Refresh inside OnResize cannot start a nested arrange
    ''' pass.
    ''' </summary>
    Private m_InResize As Boolean
    ''' <summary>
    ''' When True, OnDisplayChanged re-maximizes the window after a work-area change.
    ''' </summary>
    Private m_Maximized As Boolean
    Private m_BorderSize As Integer = 3
    Private m_NCButtonMouseOverIndex As Integer = -1
    Private m_BusinessItem As BusinessItem
    ''' <summary>
    ''' Source of the picture key, current style, portal and host. It falls back to m_BusinessItem
    ''' when none is passed.
    ''' </summary>
    Private m_ControlDataProvider As IControlDataProvider
#End Region

#Region " FormSizeDirection"
    Private Enum FormSizeDirection
        None = 0
        Left = 1
        Right = 2
        Top = 3
        Bottom = 4
    End Enum
#End Region

#Region " Properties"

#Region " WndProc"
    ''' <summary>
    ''' Passes every message to the base class, and adds one reaction to settings changes on a live
    ''' form. Exceptions, including those thrown by the base handling, are swallowed.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Once the form is disposing or disposed, messages go straight to the base with no custom
        ' handling.
        If m_disp OrElse Me.IsDisposed Then
            If m.Msg <> &H86 Then
                Select Case m.Msg
                    Case &H7C, &H7D
                End Select
            End If
            MyBase.WndProc(m)
            Return
        End If
        Try
            Select Case m.Msg
                ' WM_SETTINGCHANGE with wParam 47 (SPI_SETWORKAREA) starts a 200 ms timer only if
                ' it is not already running. A burst of such messages therefore leads to a single
                ' OnDisplayChanged when the timer ticks.
                Case &H1A
                    If m.WParam.ToInt32 = 47 Then
                        If Not m_DisplayChangedTimer.Enabled Then
                            m_DisplayChangedTimer.Interval = 200
                            m_DisplayChangedTimer.Start()
                        End If
                    End If
            End Select
            MyBase.WndProc(m)
        Catch ex As Exception

        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Backing field for Caption, kept separately from Text.
    ''' </summary>
    Protected m_Caption As String
#End Region

#Region " New"
    ''' <summary>
    ''' Uses the business item as its own control data provider.
    ''' </summary>
    Public Sub New(ByVal businessItem As BusinessItem)
        Me.New(CType(businessItem, IControlDataProvider), businessItem)
    End Sub

    ''' <summary>
    ''' Order matters: InitializeComponent creates m_picMain, which the colors, the drawer and the
    ''' container all use. The host must exist before Initialize runs and before the first resize or
    ''' paint reaches Arrange or m_picMain_Paint.
    ''' </summary>
    Public Sub New(ByVal controlDataProvider As IControlDataProvider, ByVal businessItem As BusinessItem)
        m_BusinessItem = businessItem
        m_ControlDataProvider = controlDataProvider
        ' A Nothing provider falls back to the business item, so m_ControlDataProvider is set
        ' whenever businessItem is.
        If controlDataProvider Is Nothing Then
            m_ControlDataProvider = businessItem
        End If
        AddHandler Portal.CurrentInstance.DesignStyleChanged, AddressOf DesignStyleChanged
        InitializeComponent()
        ' Runs before m_Draw exists, so only the picture box, form and skin colors are set here.
        ' The drawer receives its color in its own constructor below.
        SetColors()
        Dim picKey As String = m_ControlDataProvider.PictureKey
        If Not String.IsNullOrEmpty(picKey) Then
            Try
                ' Asks the portal image cache for the icon closest to 192x192 and clones it, so
                ' the form and title keep their own instance. Any failure leaves the default icon
                ' in place.
                Dim cloned As System.Drawing.Icon = CType(businessItem.Portal.Images.GetIcon(picKey, New System.Drawing.Size(192, 192), OblaTec.BW2Browser.ImageCache.MatchingRule.BestMatch).Clone(), System.Drawing.Icon)
                Me.Icon = cloned
                m_IconTitle = cloned
            Catch
            End Try
        End If
        SetOpacityEffect()
        ' Takes the surface color from the provider's style, while SetColors reads
        ' Application.CurrentInstance's style.
        m_Draw = New Drawing(m_ControlDataProvider.CurrentStyle.Colors.GetColor("Surface"))
        m_Draw.UseMemBitmap = False
        ' Opaque suppresses background erasing, because the skin paints the whole surface in
        ' m_picMain_Paint.
        Me.SetStyle(ControlStyles.Opaque, True)
        m_MainContainer = New ControlContainer(m_picMain, Nothing, m_ControlDataProvider.Portal.Application)
        m_MainContainer.Draw3DBorder = False
        m_MainContainer.m_ExtItem = businessItem
        m_MainContainer.m_ExtContainerDataProvider = m_ControlDataProvider
        m_Host = New ExtendedFormHost(m_MainContainer, Me, businessItem, m_ControlDataProvider)
        ' The host sits inside the container's borders and fills the rest of the box. For example,
        ' a 500-pixel-wide client with left and right borders of 2 gives a host width of 496.
        m_Host.Position = New System.Drawing.Point(m_MainContainer.LeftBorder, m_MainContainer.UpperBorder)
        m_Host.Size = New System.Drawing.Size(m_MainContainer.Box.ClientSize.Width - m_MainContainer.LeftBorder - m_MainContainer.RightBorder, m_MainContainer.Box.ClientSize.Height - m_MainContainer.UpperBorder - m_MainContainer.LowerBorder)
        ' Anchoring all four sides lets the host follow the container when Arrange resizes
        ' m_picMain.
        m_Host.Anchor = New Anchor(True, True, True, True)
        m_MainContainer.Add(m_Host)
        ' Derived setup runs once the host exists, before the initial size is applied.
        Me.Initialize()
        ' The initial size goes through SetBoundsCore, which raises it to m_Host.m_FormMinSize
        ' where needed.
        Me.Size = New System.Drawing.Size(500, 300)
        ' Lets BW2Form_KeyDown and BW2Form_KeyUp see keys before the focused child control.
        Me.KeyPreview = True
    End Sub
#End Region

#Region " Initialize"
    ''' <summary>
    ''' Override point called from the constructor after m_Host is added to the container. It is
    ''' empty in the base class.
    ''' </summary>
    Protected Overridable Sub Initialize()
    End Sub
#End Region

#Region " Set Colors"
    ''' <summary>
    ''' Applies the current style's "Surface" color. Called from the constructor and again on every
    ''' design style change.
    ''' </summary>
    Private Sub SetColors()
        Me.m_SurfaceColor = Application.CurrentInstance.CurrentStyle.Colors.GetColor("Surface")

        If (Not m_Draw Is Nothing) Then
            m_Draw.BaseColor = m_SurfaceColor
        End If
        If Not m_picMain Is Nothing Then
            m_picMain.BackColor = m_SurfaceColor
        End If
        Me.BackColor = m_SurfaceColor
        Me.Skin.FormSkin.BaseColor = m_SurfaceColor
    End Sub
#End Region

#Region " OnPaint"

    ''' <summary>
    ''' Paints the skinned form background into m_picMain. It is the only background painting,
    ''' because the form is opaque.
    ''' </summary>
    Private Sub m_picMain_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles m_picMain.Paint
        If m_Draw IsNot Nothing _
            AndAlso m_picMain IsNot Nothing Then
            m_Draw.StartSession(e.Graphics, New Point(0, 0), m_picMain.Size)
            ' Only in the normal window state with a visible status bar is the style's BarHeight
            ' passed, so the skin reserves the bar strip. Maximized or bar-less windows get the
            ' plain background.
            If Me.WindowState = FormWindowState.Normal AndAlso m_Host.StatusBar.Visible Then
                Me.Skin.ControlSkin.DrawFormBackground(m_Draw, Me.ClientRectangle, m_picMain.ClientRectangle, m_picMain.Location, Me.m_ControlDataProvider.CurrentStyle.Metrics.BarHeight)
            Else
                Me.Skin.ControlSkin.DrawFormBackground(m_Draw, Me.ClientRectangle, m_picMain.ClientRectangle, m_picMain.Location)
            End If
            m_Draw.EndSession()
        End If
    End Sub

#End Region

#Region " OnResize"
    ''' <summary>
    ''' Recomputes the skin region, then fills the client area with m_picMain and repaints.
    ''' Exceptions are swallowed, so a failed pass leaves the previous layout.
    ''' </summary>
    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
        Try
            ' The region is updated before the minimized check, so it tracks every state change,
            ' including minimizing.
            If FormBorderStyle <> FormBorderStyle.None Then
                Me.Region = Me.Skin.FormSkin.GetWindowRegion(Width, Height, WindowState)
            End If
            ' While minimized, no arrange happens and the base OnResize, and with it the Resize
            ' event, is not raised.
            If WindowState = FormWindowState.Minimized Then
                Exit Sub
            End If
            If m_InResize Then Exit Sub
            m_InResize = True
            Arrange()
            Refresh()
            m_InResize = False
            ' Resize listeners are notified only after the layout pass and repaint have finished.
            MyBase.OnResize(e)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Forces a full resize pass without a real size change, for example after a style change.
    ''' </summary>
    Friend Sub ReArrange()
        OnResize(New EventArgs)
    End Sub
#End Region

#Region " Arrange"
    ''' <summary>
    ''' Stretches m_picMain over the whole client area at the origin. The anchored host then follows
    ''' it. Does nothing when there is no business item.
    ''' </summary>
    Friend Sub Arrange()
        If m_BusinessItem Is Nothing Then
            Exit Sub
        End If
        m_picMain.Size = New Size(Me.ClientSize.Width, Me.ClientSize.Height)
        m_picMain.Location = New Point(0, 0)
    End Sub
#End Region

#Region " Maximize"
    ''' <summary>
    ''' With KeepSettings, the current location and size are stored in the host as user values
    ''' before maximizing. OnDisplayChanged passes False so it does not overwrite them with
    ''' maximized bounds.
    ''' </summary>
    Friend Sub MaximizeForm(ByVal KeepSettings As Boolean)
        If KeepSettings Then
            m_Host.m_UserPos = Me.Location
            m_Host.m_UserSize = Me.Size
        End If
        Me.WindowState = FormWindowState.Maximized
        ' While maximized, the maximize button shows the cascade (restore) glyph.
        m_MaximizeButton.Key = TitleBarButtonKey.Cascade
    End Sub
#End Region

#Region " Maximized"
    Friend ReadOnly Property Maximized() As Boolean
        Get
            Return (Me.WindowState = FormWindowState.Maximized)

        End Get
    End Property
#End Region

#Region " Sizing"
    Friend ReadOnly Property Sizing() As Boolean
        Get
            Return Me.m_FormSizing
        End Get
    End Property
#End Region

#Region " Caption "
    ''' <summary>
    ''' Setting the caption also updates the window Text.
    ''' </summary>
    Public Property Caption() As String
        Get
            Try
                Return Me.m_Caption
            Catch
                Return ""
            End Try
        End Get
        Set(ByVal Value As String)
            m_Caption = Value
            Me.Text = Value
        End Set
    End Property
#End Region

#Region " TitleIcon"
    Public Overrides Property TitleIcon() As System.Drawing.Icon
        Get
            Return m_IconTitle
        End Get

        Set(ByVal Value As System.Drawing.Icon)
            m_IconTitle = Value
            Me.Icon = Value
        End Set
    End Property
    Protected Overrides ReadOnly Property PictureKey() As String
        Get
            Return m_ControlDataProvider.PictureKey
        End Get
    End Property
    ''' <summary>
    ''' Makes the main host the selected control only while the host is in edit mode.
    ''' </summary>
    Protected Overrides Sub SetSelectedControl()
        If m_Host.Editmode Then
            FormHost.SelectedControl = m_Host
        End If
    End Sub


#End Region

#Region " Properties (FormHost)"
    ''' <summary>
    ''' Minimum size supplied by the host and enforced in SetBoundsCore.
    ''' </summary>
    Protected Overrides ReadOnly Property MinSizeHost() As Size
        Get
            Return m_Host.m_FormMinSize
        End Get
    End Property

    Protected Overrides WriteOnly Property UserPosHost() As Point
        Set(ByVal Value As Point)
            m_Host.m_UserPos = Value
        End Set
    End Property

#End Region

#Region " MainHost"
    Public ReadOnly Property MainHost() As ExtendedFormHost
        Get
            MainHost = m_Host
        End Get
    End Property
#End Region

#Region " SetNCButtons"
    ''' <summary>
    ''' Shows or hides the hide, maximize, minimize and pin title-bar buttons and counts the visible
    ''' ones for title-bar layout. For example, AllowHide and ShowPin with the others False gives a
    ''' count of 2.
    ''' </summary>
    Public Sub SetNCButtons(ByVal AllowMaximize As Boolean, ByVal AllowMinimize As Boolean, ByVal AllowHide As Boolean, ByVal ShowPin As Boolean)
        Dim lButtonCount As Integer = 0

        '----------hide
        If AllowHide Then
            lButtonCount += 1
            m_CrossButton.Visible = True
        Else
            m_CrossButton.Visible = False
        End If
        '----------maximize
        If AllowMaximize Then
            lButtonCount += 1
            m_MaximizeButton.Visible = True
        Else
            m_MaximizeButton.Visible = False
        End If
        '-----------minimize
        If AllowMinimize Then
            lButtonCount += 1
            m_MinimizeButton.Visible = True
        Else
            m_MinimizeButton.Visible = False
        End If
        '-------------pin button
        If ShowPin Then
            lButtonCount += 1
            m_PinButton.Visible = True
            ' Marks the pin as checked when the form is already topmost. The Checked bit is only
            ' added here, never cleared.
            If Me.TopMost Then
                m_PinButton.State = m_PinButton.State Or TitleBarButtonState.Checked
            End If
        Else
            m_PinButton.Visible = False
        End If
        Me.m_CountVisibleTitleBarButtons = lButtonCount
        ' Re-lays out the title-bar buttons within the current bounds, using the new count.
        Me.RefreshTitleBarButtons(Me.m_Bounds)
    End Sub
#End Region

#Region " Events"

#Region " KeyDown"
    ''' <summary>
    ''' True while a non-modifier key is held. KeyDown ignores further presses until KeyUp, a
    ''' consumed hotkey, DeactivateContainer or an auto-repeat in ProcessCmdKey clears it.
    ''' </summary>
    Friend m_KeyPressed As Boolean
    ''' <summary>
    ''' Routes a key press to container navigation or hotkeys only when this form is active and the
    ''' focused container's top host belongs to this form.
    ''' </summary>
    Private Sub BW2Form_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If (e.Handled) Then
            Exit Sub
        End If
        Try
            If e.KeyCode <> Keys.Menu Then

                If m_KeyPressed = False Then
                    ' Shift and Ctrl never set the flag, so the next key pressed with them is
                    ' still processed.
                    If e.KeyCode <> Keys.ShiftKey AndAlso e.KeyCode <> Keys.ControlKey Then
                        m_KeyPressed = True
                        'KeyDown event raised twice for alt
                    End If
                    If Not Form.ActiveForm Is Me Then 'only work in active form
                        Exit Sub
                    End If
                    ' The target container is the active container, or else the focus control's
                    ' container. Without either, the key is ignored.
                    Dim ctr As ControlContainer = Nothing
                    If FormHost.ActiveContainer IsNot Nothing Then ctr = FormHost.ActiveContainer
                    If ctr Is Nothing Then
                        If Not FormHost.FocusControl Is Nothing Then
                            ctr = FormHost.FocusControl.Container
                        End If
                    End If
                    If ctr Is Nothing Then Exit Sub

                    Dim cHost As FormHost = ctr.Host

                    ' A container without its own host borrows the host of its business item.
                    If (TypeOf ctr Is ControlContainer) AndAlso cHost Is Nothing _
                    AndAlso ctr.BusinessItem IsNot Nothing Then
                        cHost = ctr.BusinessItem.Host
                    End If

                    If Not cHost Is Nothing Then
                        If cHost.Disposed Then
                            cHost = Nothing
                        Else
                            ' Climbs from host to the host of its container's business item until
                            ' an ExtendedFormHost is reached. A host that points to itself or a
                            ' disposed host ends the walk with Nothing.
                            While Not TypeOf cHost Is ExtendedFormHost
                                If cHost.Equals(cHost.Container.BusinessItem.Host) Then
                                    cHost = Nothing
                                    Exit While
                                Else
                                    cHost = cHost.Container.BusinessItem.Host
                                    If cHost.Disposed Then
                                        cHost = Nothing
                                        Exit While
                                    End If
                                End If
                            End While
                        End If
                    End If

                    If cHost Is Nothing _
                    OrElse DirectCast(cHost, ExtendedFormHost).m_Form IsNot Me Then Exit Sub 'only work in form where leftmost container has focus

                    ' Alt with Left or Right switches tabs, and Alt with Up or Down moves between
                    ' containers. These act only on Container instances.
                    If e.Alt AndAlso e.KeyCode = Keys.Left Then
                        If (Not ctr Is Nothing) AndAlso TypeOf ctr Is Container Then
                            DirectCast(ctr, Container).ToPreviousTab()
                        End If
                    ElseIf e.Alt AndAlso e.KeyCode = Keys.Right Then
                        If (Not ctr Is Nothing) AndAlso TypeOf ctr Is Container Then
                            DirectCast(ctr, Container).ToNextTab()
                        End If
                    ElseIf e.Alt AndAlso e.KeyCode = Keys.Up Then
                        If (Not ctr Is Nothing) AndAlso TypeOf ctr Is Container Then
                            DirectCast(ctr, Container).ToPreviousContainer()
                        End If
                    ElseIf e.Alt AndAlso e.KeyCode = Keys.Down Then
                        If (Not ctr Is Nothing) AndAlso TypeOf ctr Is Container Then
                            DirectCast(ctr, Container).ToNextContainer()
                        End If
                    Else
                        ' A focused FormHost checks its own hotkeys, while any other focus control
                        ' uses its container's host. A consumed hotkey marks the event handled and
                        ' clears the press flag so the next press is processed.
                        If Not FormHost.FocusControl Is Nothing AndAlso Not FormHost.FocusControl.Container.Host Is Nothing Then
                            If TypeOf FormHost.FocusControl Is FormHost Then
                                If Not DirectCast(FormHost.FocusControl, FormHost).CheckHotKey(e.KeyCode, e.Control, e.Shift, e.Alt) Then
                                    FormHost.FocusControl.KeyDown(e.KeyCode, e.Control, e.Shift, e.Alt)
                                Else
                                    m_KeyPressed = False
                                    e.Handled = True
                                End If
                            ElseIf Not FormHost.FocusControl.Container.Host.CheckHotKey(e.KeyCode, e.Control, e.Shift, e.Alt) Then
                                FormHost.FocusControl.KeyDown(e.KeyCode, e.Control, e.Shift, e.Alt)
                            Else
                                m_KeyPressed = False
                                e.Handled = True
                            End If
                        Else
                            ' Without a usable focus control, the form's own main host handles
                            ' hotkeys and the key press.
                            If Not DirectCast(sender, BW2Form).m_Host.CheckHotKey(e.KeyCode, e.Control, e.Shift, e.Alt) Then
                                DirectCast(sender, BW2Form).m_Host.KeyDown(e.KeyCode, e.Control, e.Shift, e.Alt)
                            Else
                                m_KeyPressed = False
                                e.Handled = True
                            End If
                        End If
                    End If
                End If
            ElseIf e.KeyCode = Keys.Menu Then
                ' A lone Alt press tells the active container that Alt is down, after the same
                ' active-form and top-host checks. This walk does not test for disposed hosts.
                Dim ctr As ControlContainer = Nothing
                If Not FormHost.ActiveContainer Is Nothing Then
                    ctr = FormHost.ActiveContainer
                End If
                If (Not ctr Is Nothing) AndAlso TypeOf ctr Is Container Then
                    If Not Form.ActiveForm Is Me Then
                        Exit Sub
                    End If 'only work in active form
                    If FormHost.ActiveContainer Is Nothing Then
                        Exit Sub
                    End If
                    ctr = FormHost.ActiveContainer
                    Dim cHost As FormHost = ctr.Host
                    If Not ctr.Host Is Nothing Then
                        cHost = ctr.Host
                        While Not cHost Is Nothing AndAlso Not TypeOf cHost Is ExtendedFormHost
                            If cHost.Equals(cHost.Container.BusinessItem.Host) Then
                                cHost = Nothing
                            Else
                                cHost = cHost.Container.BusinessItem.Host
                            End If
                        End While
                    End If

                    If cHost Is Nothing _
                    OrElse DirectCast(cHost, ExtendedFormHost).m_Form IsNot Me Then Exit Sub 'only work in form where leftmost container has focus

                    DirectCast(ctr, Container).AltPressed()
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region " KeyUp"

    ''' <summary>
    ''' Forwards the release only for a press KeyDown accepted, or for Shift or Ctrl. The main host
    ''' gets it first, and the focus control gets it only if the host did not handle it.
    ''' </summary>
    Private Sub BW2Form_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Try
            If e.KeyCode <> Keys.Menu Then
                If m_KeyPressed OrElse
                    e.KeyCode = Keys.ShiftKey OrElse
                    e.KeyCode = Keys.ControlKey Then
                    m_KeyPressed = False
                    If Not FormHost.ActiveContainer Is Nothing Then
                    End If
                    If Not DirectCast(sender, BW2Form).m_Host.KeyUp(e.KeyCode, e.Control, e.Shift, e.Alt) Then
                        If Not FormHost.FocusControl Is Nothing Then
                            e.Handled = FormHost.FocusControl.KeyUp(e.KeyCode, e.Control, e.Shift, e.Alt)
                        End If
                    Else
                        e.Handled = True
                    End If
                End If
            ElseIf e.KeyCode = Keys.Menu Then
                ' Releasing Alt ends the container's Alt mode.
                DeactivateContainer()
            End If
        Catch ex As Exception

        End Try
        ' Cleared on every path, including after exceptions, so a lost KeyUp cannot block later
        ' presses.
        m_KeyPressed = False
    End Sub

#End Region

    ''' <summary>
    ''' Tells the active container that Alt was released, using the same active-form and top-host
    ''' checks as the Alt press. The flag is cleared first, so early exits still reset it.
    ''' </summary>
    Friend Sub DeactivateContainer()
        m_KeyPressed = False
        If Not FormHost.ActiveContainer Is Nothing Then
            Dim ctr As ControlContainer = FormHost.ActiveContainer
            If (Not ctr Is Nothing) AndAlso TypeOf ctr Is Container Then
                If Not Form.ActiveForm Is Me Then
                    Exit Sub
                End If 'only work in active form

                If FormHost.ActiveContainer Is Nothing Then
                    Exit Sub
                End If
                ctr = FormHost.ActiveContainer
                Dim cHost As FormHost = ctr.Host
                If Not ctr.Host Is Nothing Then
                    cHost = ctr.Host
                    While Not cHost Is Nothing AndAlso Not TypeOf cHost Is ExtendedFormHost
                        If cHost.Equals(cHost.Container.BusinessItem.Host) Then
                            cHost = Nothing
                        Else
                            cHost = cHost.Container.BusinessItem.Host
                        End If
                    End While
                End If

                If cHost Is Nothing _
                OrElse DirectCast(cHost, ExtendedFormHost).m_Form IsNot Me Then Exit Sub 'only work in form where leftmost container has focus

                DirectCast(ctr, Container).AltReleased()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Read from the live keyboard state, not from any event, so it reflects the moment of the
    ''' call.
    ''' </summary>
    Public Shared ReadOnly Property ControlPressed() As Boolean
        Get
            Return (System.Windows.Forms.Control.ModifierKeys And Keys.Control) <> 0
        End Get
    End Property

    Public Shared ReadOnly Property ShiftPressed() As Boolean
        Get
            Return (System.Windows.Forms.Control.ModifierKeys And Keys.Shift) <> 0
        End Get
    End Property
    Public Shared ReadOnly Property AltPressed() As Boolean
        Get
            Return (System.Windows.Forms.Control.ModifierKeys And Keys.Alt) <> 0
        End Get
    End Property

#Region " MouseWheel"
    ''' <summary>
    ''' Sends the wheel delta to the control under the mouse. Otherwise it goes to the host of the
    ''' container under the mouse, and finally to the form's own host.
    ''' </summary>
    Private Sub BW2Form_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseWheel
        Try
            If Not FormHost.m_MouseOverControl Is Nothing Then
                FormHost.m_MouseOverControl.MouseWheel(e.Delta, Me)
            ElseIf Not ControlContainer.m_MouseOverContainer Is Nothing AndAlso Not ControlContainer.m_MouseOverContainer.Host Is Nothing Then
                ControlContainer.m_MouseOverContainer.Host.MouseWheel(e.Delta, Me)
            Else
                m_Host.MouseWheel(e.Delta, Me)
            End If
        Catch
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Focus arriving at an inactive form activates it, which triggers BW2Form_Activated.
    ''' </summary>
    Private Sub BW2Form_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus
        Try
            If Not Form.ActiveForm Is Me Then
                Activate()
            End If
        Catch ex As Exception

        End Try
    End Sub

#Region " Closing"
    ''' <summary>
    ''' Leaves edit mode, then lets the business item decide between saving, closing and hiding.
    ''' Exceptions that reach the outer Try are swallowed.
    ''' </summary>
    Private Sub BW2Form_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Try

            If Not m_Host Is Nothing AndAlso m_Host.Editmode Then
                m_Host.Editmode = False
            End If

            ' Skipped when there is no provider host or the item is already hiding, so the close
            ' then proceeds without the save check.
            If Not m_ControlDataProvider Is Nothing AndAlso Not m_ControlDataProvider.Host Is Nothing AndAlso Not m_BusinessItem.m_Hiding Then
                m_BusinessItem.ExecuteAsInteractive(Sub(interactive As IInteractive)
                                                        Try
                                                            m_Host.DeActivateChain()
                                                            ' A refused save cancels the close. Otherwise the
                                                            ' provider is closed when m_CloseAfterHide is set (a
                                                            ' failed Close cancels), and hidden when it is not.
                                                            If Not m_BusinessItem.CheckSave() Then
                                                                e.Cancel = True
                                                                Exit Sub
                                                            End If
                                                            If m_BusinessItem IsNot Nothing Then
                                                                If m_BusinessItem.m_CloseAfterHide Then
                                                                    If Not m_ControlDataProvider.Close() Then
                                                                        e.Cancel = True
                                                                        Exit Sub
                                                                    End If
                                                                Else
                                                                    m_ControlDataProvider.Hide()
                                                                End If
                                                            End If
                                                        Catch ex As Nortavex.LocalizableException
                                                            e.Cancel = True
                                                            Throw
                                                        Catch ex As BW2DataException
                                                            e.Cancel = True
                                                            Throw
                                                        Catch ex As BW2Exception
                                                            e.Cancel = True
                                                            Throw
                                                        End Try
                                                    End Sub, Nothing)

            End If
        Catch
        End Try
    End Sub
#End Region

#Region " VisibleChanged"
    ''' <summary>
    ''' Hides any open balloon help. When the form becomes invisible, the shared active container
    ''' and focus control are cleared so no key or focus routing targets it.
    ''' </summary>
    Private Sub BW2Form_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        Try

            If Not Control.m_BalloonForm Is Nothing Then Control.HideContextHelp()
            If Not Me.Visible Then
                FormHost.ActiveContainer = Nothing
                FormHost.FocusControl = Nothing
            End If
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region " Deactivate"
    ''' <summary>
    ''' Losing activation ends Alt mode on the active container, as releasing Alt would.
    ''' </summary>
    Private Sub BW2Form_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate
        Try
            DeactivateContainer()
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region " Activated"
    ''' <summary>
    ''' Container and focus-control name restored on activation. Nothing here sets them.
    ''' </summary>
    Friend m_oldContainer As ControlContainer
    Friend m_oldFocusControl As String
    ''' <summary>
    ''' Restores the remembered container and control, looked up by name, and focuses it. Without a
    ''' remembered container, the host picks the first focus. Returns early if the designer controls
    ''' are not built yet.
    ''' </summary>
    Private Sub BW2Form_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        Try
            If m_picMain Is Nothing Then Exit Sub
            If Not m_oldContainer Is Nothing Then
                FormHost.ActiveContainer = m_oldContainer
                FormHost.FocusControl = m_oldContainer.Control(m_oldFocusControl)
                ' If the stored container is unusable but the control was found, the control's own
                ' container becomes active.
                If FormHost.ActiveContainer Is Nothing AndAlso FormHost.FocusControl IsNot Nothing Then
                    FormHost.ActiveContainer = FormHost.FocusControl.Container
                End If
                If FormHost.FocusControl IsNot Nothing Then
                    FormHost.FocusControl.SetFocusInner()
                End If
            Else
                m_Host.SetFirstFocus(False)
            End If
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region " SetBoundsCore"
    ''' <summary>
    ''' Keeps the window at least the host's minimum size. For a minimum of 300x200, a request of
    ''' 250x400 becomes 300x400.
    ''' </summary>
    Protected Overrides Sub SetBoundsCore(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, ByVal specified As System.Windows.Forms.BoundsSpecified)
        Try
            Dim MinimumSize As Size = m_Host.m_FormMinSize
            ' With BoundsSpecified.All, the requested size is replaced by the current size, so
            ' only the position moves. For example, SetBounds(10, 10, 800, 600) keeps a 500x300
            ' window at 500x300.
            If specified = BoundsSpecified.All Then
                width = Me.Width
                height = Me.Height
            End If
            If width < MinimumSize.Width Then
                width = MinimumSize.Width
            End If
            If height < MinimumSize.Height Then
                height = MinimumSize.Height
            End If
        Catch
        End Try
        MyBase.SetBoundsCore(x, y, width, height, specified)
    End Sub
#End Region

#Region " PreprocessMessage"
    ''' <summary>
    ''' An exception from the base handling makes the function return False, the Boolean default.
    ''' </summary>
    Public Overrides Function PreProcessMessage(ByRef msg As System.Windows.Forms.Message) As Boolean
        Try
            Return MyBase.PreProcessMessage(msg)
        Catch ex As Exception
        End Try
    End Function
#End Region

#Region " ProcessCmdKey"
    ''' <summary>
    ''' Lets arrow and page keys repeat in KeyDown while held.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Try
            If msg.Msg = &H100 Then
                Dim Code As Keys = (keyData And Keys.KeyCode)
                Select Case Code
                    Case Keys.Left, Keys.Right, Keys.Up, Keys.Down, Keys.PageDown, Keys.PageUp
                        ' Bit 30 of a WM_KEYDOWN lParam is set when the key was already down,
                        ' meaning an auto-repeat. Clearing m_KeyPressed lets KeyDown process each
                        ' repeat instead of ignoring it.
                        If (msg.LParam.ToInt32() And 1 << 30) <> 0 Then
                            'no repeat
                            m_KeyPressed = False
                        End If
                End Select
            End If
            Return MyBase.ProcessCmdKey(msg, keyData)
        Catch ex As Exception
        End Try
    End Function
#End Region

#End Region

    ''' <summary>
    ''' One-shot debounce timer started by WndProc on work-area changes and stopped on its first
    ''' tick.
    ''' </summary>
    Private WithEvents m_DisplayChangedTimer As New System.Windows.Forms.Timer

#Region " OnDisplayChanged "
    ''' <summary>
    ''' Re-applies maximization after a work-area change. An already maximized window is minimized
    ''' first so the maximize takes effect against the new area. False keeps the stored restore
    ''' bounds.
    ''' </summary>
    Protected Overridable Sub OnDisplayChanged()
        If (m_Maximized) Then
            If (Me.WindowState = FormWindowState.Maximized) Then
                Me.WindowState = FormWindowState.Minimized
            End If
            Me.MaximizeForm(False)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Raised by the portal on a design style change. It recolors, re-lays out the form, refreshes
    ''' the host's children and repaints.
    ''' </summary>
    Private Sub DesignStyleChanged()
        SetColors()
        Me.ReArrange()
        m_Host.RefreshChildren()
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Stops the timer before calling OnDisplayChanged, so a burst of settings messages gives one
    ''' call. On a disposing form it returns without stopping the timer.
    ''' </summary>
    Private Sub m_DisplayChangedTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_DisplayChangedTimer.Tick
        Try
            If m_disp Then Exit Sub
            m_DisplayChangedTimer.Stop()
            OnDisplayChanged()
        Catch ex As Exception

        End Try
    End Sub

End Class
End Namespace
