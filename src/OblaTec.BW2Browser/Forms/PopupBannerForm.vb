' Shows a small pop-up banner for a business item in one of a fixed grid of screen slots near the
' bottom-right corner. The banner fades in, can auto-close, and fades out and closes when clicked
' or closed. A shared slot table hands each new banner the lowest free position and takes it back
' when the banner closes. TimerFade drives both the opacity ramp and any move or resize animation.
' TimerAutoClose starts only once the fade-in has reached full strength and the mouse is outside
' the banner and its child controls. Clicks are turned into BannerEvent notifications; if no
' handler marks them handled, the banner opens the bound item.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports OblaTec.BW2Browser.BusinessObjects

Namespace Forms
Partial Public Class PopupBannerForm
    Inherits InactiveWindowsForm

    ''' <summary>
    ''' Amount added to m_fadeValue per fade tick while fading in, multiplied by Speed. At step 2
    ''' and Speed 1, a fade-in from 0 reaches 100 in 50 ticks.
    ''' </summary>
    Public FADE_IN_STEP As Integer = 2
    Public FADE_OUT_STEP As Integer = 1

    ''' <summary>
    ''' Hit area of the painted close button, in client coordinates. Mouse down, move and up all
    ''' test against it, and repaints are limited to it.
    ''' </summary>
    Dim ButtonCloseRect As New Rectangle(310, 8, 16, 16)

    ''' <summary>
    ''' Signed fade step: positive while fading in, negative while fading out. Each tick adds it,
    ''' times Speed, to m_fadeValue.
    ''' </summary>
    Dim m_fadeDirection As Integer = 1
    ''' <summary>
    ''' Fade progress from 0 (hidden) to 100 (fully shown). Reaching 0 closes the form; reaching 100
    ''' may start the auto-close timer.
    ''' </summary>
    Dim m_fadeValue As Integer = 0
    Dim m_mustClose As Boolean = False
    Dim m_ShowClose As Boolean = True
    Dim m_ShowPin As Boolean = False

    ''' <summary>
    ''' Multiplier for both fade and move steps. MustClose and the close button raise it to 5, so a
    ''' fade-out at step 1 goes from 100 to 0 in 20 ticks.
    ''' </summary>
    Dim m_speed As Integer = 1

    ''' <summary>
    ''' Start and end bounds of the move or resize animation. TimerFade interpolates between them
    ''' using m_moveValue.
    ''' </summary>
    Dim m_moveFrom As Rectangle
    Dim m_moveTo As Rectangle
    Dim m_moving As Boolean = False
    ''' <summary>
    ''' Move progress from 0 to 100 percent along m_moveFrom to m_moveTo. It is clamped at both ends
    ''' in TimerFade_Tick.
    ''' </summary>
    Dim m_moveValue As Double = 0.0
    ''' <summary>
    ''' Percent of the move added per tick, before Speed is applied. The move and size setters
    ''' derive it from the travel distance.
    ''' </summary>
    Dim m_moveDirection As Double = 1

    Dim m_icon As Icon
    Dim m_subIcons As ArrayList = New ArrayList
    Dim m_date As DateTime
    Dim m_autoClose As Boolean = True
    ''' <summary>
    ''' m_over is set while the pointer is over the form itself, and m_overChild while it is over a
    ''' label or the pin button. Auto-close waits while either is set.
    ''' </summary>
    Dim m_over As Boolean = False
    Dim m_overChild As Boolean = False
    Dim m_item As BusinessItem
    Dim m_itemID As Long
    Dim m_boi As Infos.BusinessObjectInfo
    ''' <summary>
    ''' Item supplied directly through SetItem(BusinessItem). Its Closed event closes this banner.
    ''' </summary>
    Dim WithEvents m_bg_item As BusinessItem
    ''' <summary>
    ''' Pin and close images cloned from the portal's image store in SetPortal. img0 is the pin
    ''' image while auto-close is on, img1 while it is off, and img2 while hovering the pin with
    ''' auto-close on.
    ''' </summary>
    Dim img1 As System.Drawing.Image, img2 As System.Drawing.Image, img3 As System.Drawing.Image, img4 As System.Drawing.Image, img0 As System.Drawing.Image

    Dim m_portal As Portal


    Private m_fadeState As FadeStateEnum = FadeStateEnum.Hidden

    ''' <summary>
    ''' Key of the slot taken from sm_UnusedSlots. It is 0 when no slot was free, because slot keys
    ''' run from 1 to 24.
    ''' </summary>
    Dim m_Slot As Integer
    Dim m_SlotLocation As Point
    ''' <summary>
    ''' Shared by all banners: maps each free slot number to its screen location. GetSlot removes an
    ''' entry and ReleaseSlot puts it back.
    ''' </summary>
    Shared sm_UnusedSlots As Hashtable

    Event BannerEvent(sender As PopupBannerForm, e As ControlEventArg)

    ''' <summary>
    ''' Close-button drawing state, passed to DrawThemeBackground. The value 0 is drawn as state 1.
    ''' Mouse handlers move it between 0, 1, 2 and 3.
    ''' </summary>
    Dim ButtonCloseState As Integer

    ''' <summary>
    ''' Builds the shared slot table on first use, then claims a slot before the caller sets any
    ''' content.
    ''' </summary>
    Public Sub New()
        MyBase.New

        ' User painting, all-in-WM_PAINT drawing and double buffering let the gradient background
        ' and border repaint without flicker.
        Me.SetStyle(ControlStyles.UserMouse, True)
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.DoubleBuffer, True)

        ' Fills 3 columns of 8 rows, keyed y + x*8, so keys 1 to 8 form the rightmost column from
        ' the bottom up. With a 1920x1040 working area, slot 1 is at (1520, 940), slot 2 at (1520,
        ' 860), and slot 9 at (1120, 940). The positions use the primary screen's working area as
        ' it was when the first banner was created.
        If sm_UnusedSlots Is Nothing Then
            sm_UnusedSlots = New Hashtable
            For x = 0 To 2
                For y = 1 To 8
                    sm_UnusedSlots.Item(y + x * 8) = New Point(Screen.PrimaryScreen.WorkingArea.Width - 400 * (x + 1), Screen.PrimaryScreen.WorkingArea.Height - 20 - 80 * y)
                Next
            Next
        End If

        InitializeComponent()

        ' Must come after InitializeComponent, because GetSlot sets Location and may set
        ' AutoClose, which touches TimerAutoClose and ButtonPin.
        GetSlot()

        ButtonPin.Visible = m_ShowPin
    End Sub

    ''' <summary>
    ''' Stores the portal and, the first time it is called on this instance, clones the pin and
    ''' close images from the portal's image store.
    ''' </summary>
    Public Sub SetPortal(p As Portal)
        m_portal = p

        If img0 Is Nothing Then
            img0 = CType(p.Images.GetImage("false").Clone(), Image)
            img1 = CType(p.Images.GetImage("true").Clone(), Image)
            img2 = CType(p.Images.GetImage("tristate").Clone(), Image)
            img3 = CType(p.Images.GetImage("balloonclosegray").Clone(), Image)
            img4 = CType(p.Images.GetImage("ballooncloseorange").Clone(), Image)

            ' Re-applying AutoClose refreshes the pin image now that img0 and img1 exist. It also
            ' re-evaluates whether the auto-close timer should run.
            AutoClose = AutoClose
        End If
        Cursor = Cursors.Hand
    End Sub

    ''' <summary>
    ''' Binds the banner by ID only; no item object is held. OnOpenItem opens the item through the
    ''' portal when the banner is clicked.
    ''' </summary>
    Public Sub SetItem(ID As Long, boi As Infos.BusinessObjectInfo)
        m_item = Nothing
        m_itemID = ID
        m_boi = boi
        SetPortal(boi.Portal)
    End Sub

    ''' <summary>
    ''' Binds an existing item through the WithEvents field, so its Closed event ends the banner.
    ''' The ID and business object info are copied from it.
    ''' </summary>
    Public Sub SetItem(bi As BusinessItem)
        m_item = Nothing
        m_bg_item = bi
        m_itemID = bi.ID
        m_boi = bi.BusinessObject
        SetPortal(m_boi.Portal)
    End Sub

    Property ShowPin As Boolean
        Set(value As Boolean)
            m_ShowPin = value
            ButtonPin.Visible = m_ShowPin
        End Set
        Get
            Return m_ShowPin
        End Get
    End Property


    Property ShowClose As Boolean
        Set(value As Boolean)
            m_ShowClose = value
            Invalidate()
        End Set
        Get
            Return m_ShowClose
        End Get
    End Property

    ''' <summary>
    ''' The setter picks a 32x32 image from the given icon; it is painted at (8,12).
    ''' </summary>
    Property ObjectIcon() As Icon
        Get
            Return m_icon
        End Get
        Set(ByVal Value As Icon)
            m_icon = New Icon(Value, New Size(32, 32))
            Invalidate()
        End Set
    End Property

    ReadOnly Property Icons() As Icon()
        Get
            Return CType(m_subIcons.ToArray(GetType(Icon)), Icon())
        End Get
    End Property

    ''' <summary>
    ''' Adds a 16x16 icon to the row painted by the Paint handler. Adding any icon hides the date
    ''' label, because the row shares its area.
    ''' </summary>
    Public Sub AddIcon(icon As Icon)
        m_subIcons.Add(icon)
        LabelDate.Visible = False
        Invalidate()
    End Sub

    Public Sub ClearIcons()
        m_subIcons.Clear()
        Invalidate()
    End Sub

    ''' <summary>
    ''' Setting True raises Speed to 5 and starts a fade-out that ends in Close. FadeIn refuses to
    ''' run once it is set.
    ''' </summary>
    Property MustClose() As Boolean
        Get
            Return m_mustClose
        End Get
        Set(ByVal Value As Boolean)
            m_mustClose = Value
            If m_mustClose Then
                Speed = 5
                FadeOutAndClose()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Keeps only the first two non-blank lines of the trimmed text, each ending in vbCrLf. For
    ''' example, "a", blank, "b", "c" becomes "a", "b".
    ''' </summary>
    Property Body() As String
        Get
            Return LabelBody.Text
        End Get
        Set(ByVal Value As String)
            Value = Trim(Value)
            Dim lines() As String = Split(Value, vbCrLf)
            Value = ""
            Dim linecount As Integer = 0
            For x As Integer = 0 To lines.GetUpperBound(0)
                If Trim(lines(x)) <> "" Then
                    Value = Value & lines(x) & vbCrLf
                    linecount += 1
                    If linecount = 2 Then Exit For
                End If
            Next
            LabelBody.Text = Value
        End Set
    End Property

    Property Subject() As String
        Get
            Return LabelSubject.Text
        End Get
        Set(ByVal Value As String)
            LabelSubject.Text = Value
            UpdateLabelPos()
        End Set
    End Property


    Property From() As String
        Get
            Return LabelFrom.Text
        End Get
        Set(ByVal Value As String)
            LabelFrom.Text = Value
        End Set
    End Property


    Property Speed() As Integer
        Get
            Return m_speed
        End Get
        Set(ByVal Value As Integer)
            m_speed = Value
        End Set
    End Property

    ''' <summary>
    ''' A DateTime with zero ticks (the default value) hides the date label. Any other value is
    ''' shown as a short weekday name and 24-hour time.
    ''' </summary>
    Property [Date]() As System.DateTime
        Get
            Return m_date
        End Get
        Set(ByVal Value As System.DateTime)
            m_date = Value
            If m_date.Ticks = 0 Then
                LabelDate.Text = ""
                LabelDate.Visible = False
            Else
                LabelDate.Text = Format(m_date, "ddd, HH:mm")
                LabelDate.Visible = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Changing the interval stops the timer first. A positive value turns AutoClose on and 0 or
    ''' less turns it off; the AutoClose setter then decides whether the timer restarts.
    ''' </summary>
    Property AutoCloseInterval As Integer
        Get
            Return TimerAutoClose.Interval
        End Get
        Set(value As Integer)
            TimerAutoClose.Enabled = False
            TimerAutoClose.Interval = value
            AutoClose = value > 0
        End Set
    End Property

    Property AutoClose() As Boolean
        Get
            Return m_autoClose
        End Get
        Set(ByVal Value As Boolean)
            m_autoClose = Value
            ' The timer runs only when auto-close is on and the fade-in has finished. Otherwise
            ' TimerFade_Tick starts it when m_fadeValue reaches 100.
            TimerAutoClose.Enabled = m_autoClose AndAlso m_fadeValue = 100
            If AutoClose Then
                ButtonPin.Image = img0
            Else
                ButtonPin.Image = img1
            End If

        End Set
    End Property

    ''' <summary>
    ''' Animates from the given point to the current bounds. The step is 1 divided by the distance,
    ''' so 200 px gives 0.005 percent per tick; a zero distance uses 1.
    ''' </summary>
    Property MoveFrom As Point
        Get
            Return m_moveFrom.Location
        End Get
        Set(ByVal value As Point)
            m_moveTo.Location = Location
            m_moveTo.Size = Size
            m_moveFrom.Size = Size
            m_moveFrom.Location = value
            m_moving = True
            m_moveValue = 0
            m_moveDirection = Math.Abs(m_fadeDirection)
            Dim x As Double = m_moveTo.X - m_moveFrom.X
            Dim y As Double = m_moveTo.Y - m_moveFrom.Y
            Dim z = Math.Sqrt(x * x + y * y)
            If z = 0 Then
                z = 1
            Else
                z = 1 / z
            End If
            m_moveDirection = z
        End Set
    End Property

    ''' <summary>
    ''' Animates from the current bounds to the given point, keeping any target size already set.
    ''' The step comes from the distance between the rectangles' centres.
    ''' </summary>
    Property MoveTo() As Point
        Get
            Return m_moveTo.Location
        End Get
        Set(ByVal value As Point)
            m_moveTo.Location = value
            If m_moveTo.Size.IsEmpty Then m_moveTo.Size = Size
            m_moveFrom.Size = Size
            m_moveFrom.Location = Location
            m_moving = True
            m_moveValue = 0
            Dim x = m_moveTo.X + m_moveTo.Width / 2 - (m_moveFrom.X + m_moveFrom.Width / 2)
            Dim y = m_moveTo.Y + m_moveTo.Height / 2 - (m_moveFrom.Y + m_moveFrom.Height / 2)
            Dim z = Math.Sqrt(x * x + y * y)
            If z = 0 Then
                z = 100
            Else
                ' 100 / distance * 2 percent per tick moves about 2 px per tick at Speed 1. For
                ' example, 200 px gives a step of 1 and takes 100 ticks. A zero distance uses 100,
                ' so the move finishes in one tick.
                z = 100 / z * 2
            End If
            m_moveDirection = z
        End Set
    End Property

    ''' <summary>
    ''' Animates to a new size. It keeps a target location already set, or uses the current location
    ''' when none is set.
    ''' </summary>
    Property SizeTo As Size
        Get
            Return m_moveTo.Size
        End Get
        Set(ByVal value As Size)
            If m_moveTo.Location.IsEmpty Then m_moveTo.Location = Location
            m_moveTo.Size = value
            m_moveFrom.Size = Size
            m_moveFrom.Location = Location
            m_moving = True
            m_moveValue = 0
            Dim x = m_moveTo.X + m_moveTo.Width / 2 - (m_moveFrom.X + m_moveFrom.Width / 2)
            Dim y = m_moveTo.Y + m_moveTo.Height / 2 - (m_moveFrom.Y + m_moveFrom.Height / 2)
            Dim z = Math.Sqrt(x * x + y * y)
            If z = 0 Then
                z = 100
            Else
                z = 100 / z * 2
            End If
            m_moveDirection = z
        End Set
    End Property

    ''' <summary>
    ''' Sets both ends of a move at the current size. The step is abs(m_fadeDirection), so a fade-in
    ''' at step 2 covers the move in 50 ticks at Speed 1.
    ''' </summary>
    Sub MoveFromTo(fromPt As Point, toPt As Point)
        m_moveTo.Location = toPt
        m_moveTo.Size = Size
        m_moveFrom.Size = Size
        m_moveFrom.Location = fromPt
        m_moving = True
        m_moveValue = 0
        m_moveDirection = Math.Abs(m_fadeDirection)
    End Sub

    ''' <summary>
    ''' Sub-icon i sits at x = i*20 + 8, y 52, in a 16x16 box. For example, index 2 is at x 48.
    ''' Paint and OnMouseUp both use this, so drawing and hit-testing stay aligned.
    ''' </summary>
    Private Function GetIconRect(iconIx As Integer) As Rectangle
        Dim leftMargin As Integer = 8
        Dim count As Integer = m_subIcons.Count
        If count > 1 Then
            leftMargin = 8
        End If
        Return New Rectangle(iconIx * 20 + leftMargin, 52, 16, 16)
    End Function

    ''' <summary>
    ''' Draws the object icon, the framed sub-icons and a two-tone outer frame over the background
    ''' painted in OnPaintBackground. Drawing errors are swallowed.
    ''' </summary>
    Private Sub PopupBannerForm_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Try
            If m_icon IsNot Nothing Then
                e.Graphics.DrawIcon(m_icon, New Rectangle(8, 12, 32, 32))
            End If
            Dim asub = m_subIcons.Count
            For a As Integer = 0 To m_subIcons.Count - 1
                Dim rct As Rectangle = GetIconRect(a)
                e.Graphics.DrawRectangle(Pens.DarkGray, rct)
                e.Graphics.DrawIcon(CType(m_subIcons.Item(a), Icon), rct)
            Next
            e.Graphics.DrawRectangle(Pens.DarkGray, 0, 0, Width - 1, Height - 1)
            e.Graphics.DrawRectangle(Pens.LightGray, 1, 1, Width - 2, Height - 2)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Shows the subject label only when the subject is non-empty. The body then sits below it;
    ''' otherwise the body takes over the subject's area.
    ''' </summary>
    Private Sub UpdateLabelPos()
        Dim old As Boolean = LabelSubject.Visible
        LabelSubject.Visible = Subject <> ""
        If Subject <> "" Then
            LabelBody.Location = New Point(56, 44)
            LabelBody.Size = New Size(252, 26)
        Else
            LabelBody.Location = New Point(56, LabelSubject.Top)
            ' The body starts at the subject's top and grows by the freed height minus 3. With a
            ' subject top of 24, the height becomes 26 + 20 - 3 = 43.
            LabelBody.Size = New Size(252, 26 + (44 - LabelSubject.Top) - 3)
        End If
    End Sub

    Protected Sub OnStartShowing()
    End Sub

    Protected Sub OnStopShowing()
    End Sub

    Protected Sub OnStartHiding()
    End Sub

    Protected Sub OnStopHiding()
    End Sub

    ''' <summary>
    ''' Starts a fade-out from the current m_fadeValue; the fade tick closes the form when it
    ''' reaches 0.
    ''' </summary>
    Public Sub FadeOutAndClose()

        m_fadeDirection = -FADE_OUT_STEP
        FadeState = FadeStateEnum.FadingOut
        SetLocation()
        TimerFade.Enabled = True

    End Sub

    ''' <summary>
    ''' Reverses a fade-out that is still running, unless MustClose is set.
    ''' </summary>
    Public Sub FadeIn()
        If m_mustClose Then Return
        m_fadeDirection = FADE_IN_STEP
        FadeState = FadeStateEnum.FadingIn
        SetLocation()
        TimerFade.Enabled = True
        If AutoClose Then
            ' Assigning the interval to itself stops the auto-close timer. The AutoClose setter
            ' restarts it only if the fade is already complete, so hovering restarts the
            ' countdown.
            AutoCloseInterval = AutoCloseInterval
        End If
    End Sub


    Enum FadeStateEnum
        Hidden
        FadingIn
        Showing
        FadingOut
    End Enum

    ''' <summary>
    ''' A change calls the leaving hook of the old state and the entering hook of the new state.
    ''' Reaching Showing calls OnStopShowing again. Any change then relays out the labels through
    ''' SetLocation.
    ''' </summary>
    Public Property FadeState As FadeStateEnum
        Get
            Return m_fadeState
        End Get
        Set(value As FadeStateEnum)
            If m_fadeState <> value Then
                Select Case m_fadeState
                    Case FadeStateEnum.FadingIn
                        OnStopShowing()
                    Case FadeStateEnum.FadingOut
                        OnStopHiding()
                End Select

                m_fadeState = value

                Select Case m_fadeState

                    Case FadeStateEnum.FadingIn
                        OnStartShowing()
                    Case FadeStateEnum.FadingOut
                        OnStartHiding()
                    Case FadeStateEnum.Showing
                        OnStopShowing()
                End Select

                SetLocation()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Linear blend from a to b by v percent, with v rounded to an integer and the result
    ''' truncated. For example, a=100, b=300, v=25 gives (100*75 + 300*25) \ 100 = 150.
    ''' </summary>
    Private Function Interpolate(a As Integer, b As Integer, v As Double) As Integer
        Dim x As Integer = CInt(v)
        Dim xa As Integer = 100 - x
        Dim S As Integer = 100
        Return (a * xa + (b * x)) \ S
    End Function

    ''' <summary>
    ''' Each tick advances the fade and, when a move is active, the bounds. Any exception is
    ''' swallowed so the timer keeps working.
    ''' </summary>
    Private Sub TimerFade_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerFade.Tick
        Try
            m_fadeValue += m_fadeDirection * Speed
            If m_fadeValue <= 0 Then
                m_fadeValue = 0
                ' Reaching 0 on a fade-out ends the banner. Close runs OnClosed, which frees the
                ' slot.
                FadeState = FadeStateEnum.Hidden

                TimerFade.Stop()
                Close()
                Return
            ElseIf m_fadeValue >= 100 Then
                m_fadeValue = 100
                FadeState = FadeStateEnum.Showing
                ' Auto-close starts only after a full fade-in with the pointer outside the form
                ' and its children.
                If AutoClose AndAlso Not m_over AndAlso Not m_overChild Then TimerAutoClose.Start()
            End If
            ' Opacity never drops below 0.5. A banner fading in from 0 therefore shows at half
            ' strength until m_fadeValue passes 50.
            Opacity = Math.Max(0.5, m_fadeValue / 100)

            If m_moving Then
                ' Move progress uses the same Speed multiplier as the fade. The fade-in and a move
                ' therefore speed up together.
                m_moveValue += m_moveDirection * Speed
                If m_moveValue <= 0 Then
                    m_moveValue = 0.0
                End If
                If m_moveValue >= 100 Then
                    m_moveValue = 100
                End If
                SetBounds(Interpolate(m_moveFrom.X, m_moveTo.X, m_moveValue), Interpolate(m_moveFrom.Y, m_moveTo.Y, m_moveValue), Interpolate(m_moveFrom.Width, m_moveTo.Width, m_moveValue), Interpolate(m_moveFrom.Height, m_moveTo.Height, m_moveValue))
            End If
            ' The timer keeps ticking while m_moving is True, even after the fade completes.
            If m_fadeValue = 100 AndAlso Not m_moving Then
                TimerFade.Stop()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Showing the form starts a fade-in and hiding it starts a fade-out. ShowPopup relies on this
    ''' when it calls Show.
    ''' </summary>
    Private Sub PopupBannerForm_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        Try
            If Visible Then
                m_fadeDirection = FADE_IN_STEP
                TimerFade.Enabled = True
            Else
                m_fadeDirection = -FADE_OUT_STEP
                TimerFade.Enabled = True
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Works as a one-shot: it stops itself, then fades out only if the pointer is not over the
    ''' banner.
    ''' </summary>
    Private Sub TimerAutoClose_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerAutoClose.Tick
        Try
            TimerAutoClose.Stop()
            If Not m_over AndAlso Not m_overChild Then
                FadeOutAndClose()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Any pointer movement over the form or a label calls FadeIn, which brings back a banner that
    ''' is fading out.
    ''' </summary>
    Private Sub PopupBannerForm_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        Try
            FadeIn()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub LabelBody_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles LabelBody.MouseMove
        Try
            FadeIn()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub LabelFrom_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles LabelFrom.MouseMove
        Try
            FadeIn()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub LabelSubject_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles LabelSubject.MouseMove
        Try
            FadeIn()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Takes the free slot with the smallest key, so banners fill the right column bottom-up before
    ''' moving left. With all 24 slots taken, the banner is placed 20 px from the right edge and
    ''' auto-close is turned off.
    ''' </summary>
    Private Sub GetSlot()
        Dim found As Integer = Integer.MaxValue
        Dim enu = sm_UnusedSlots.GetEnumerator
        While enu.MoveNext
            Dim x = CType(enu.Current, DictionaryEntry)
            If CInt(x.Key) < found Then found = CInt(x.Key)
        End While
        If found < Integer.MaxValue Then
            m_Slot = found
            m_SlotLocation = CType(sm_UnusedSlots.Item(m_Slot), Point)
            sm_UnusedSlots.Remove(m_Slot)
            Location = m_SlotLocation
        Else
            Location = New Point(Screen.PrimaryScreen.WorkingArea.Width - 20, Screen.PrimaryScreen.WorkingArea.Height - 20 - 80)
            Me.AutoClose = False
        End If

    End Sub

    ''' <summary>
    ''' Returns the slot to the shared table so the next banner can reuse it. Slot 0 means no slot
    ''' was taken.
    ''' </summary>
    Private Sub ReleaseSlot()
        If m_Slot <> 0 Then
            sm_UnusedSlots.Item(m_Slot) = m_SlotLocation
        End If
    End Sub

    ''' <summary>
    ''' Creates, fills and shows a banner for an existing item. The icons argument is a
    ''' semicolon-separated list of icon names. A numeric entry is first resolved to a picture name
    ''' through the portal cache, and entries that resolve to an empty name are skipped.
    ''' </summary>
    Public Overloads Shared Function ShowPopup(bi As BusinessItem, from As String, subject As String, text As String, d As DateTime, Optional icons As String = "") As PopupBannerForm

        Dim p As New PopupBannerForm
        p.From = from
        p.Date = d
        p.Subject = subject
        p.Body = text
        p.SetItem(bi)
        p.ObjectIcon = bi.GetIcon(bi.BusinessObject.PictureKey)
        p.BackColor = bi.Portal.Application.CurrentStyle.Colors.GetColor("Inlay")
        If icons <> "" Then
            Dim ss() As String = Split(icons, ";")
            For Each ico As String In ss
                If IsNumeric(ico) Then ico = bi.Portal.Cache. _
                    GetItemTextPictureName(CLng(ico))
                If ico <> "" Then
                    p.AddIcon(bi.GetIcon(ico))
                End If
            Next
        End If
        ' The state is set before Show. Show then raises VisibleChanged, which starts the fade
        ' timer with the fade-in step.
        p.FadeState = FadeStateEnum.FadingIn
        p.SetLocation()
        p.Show()
        Return p
    End Function

    ''' <summary>
    ''' Same as the item overload, but binds only an ID. The icons are cloned from the portal's
    ''' image store instead of taken from an item.
    ''' </summary>
    Public Overloads Shared Function ShowPopup(ItemID As Long, boi As Infos.BusinessObjectInfo, from As String, subject As String, text As String, d As DateTime, Optional icons As String = "") As PopupBannerForm

        Dim p As New PopupBannerForm
        p.From = from
        p.Date = d
        p.Subject = subject
        p.Body = text
        p.ObjectIcon = CType(boi.Portal.Images.GetIcon(boi.PictureKey).Clone(), Icon)
        p.BackColor = boi.Portal.Application.CurrentStyle.Colors.GetColor("Inlay")
        p.SetItem(ItemID, boi)
        If icons <> "" Then
            Dim ss() As String = Split(icons, ";")
            For Each ico As String In ss
                If IsNumeric(ico) Then ico = boi.Portal.Cache. _
                    GetItemTextPictureName(CLng(ico))
                If ico <> "" Then
                    p.AddIcon(CType(boi.Portal.Images.GetIcon(ico).Clone(), Icon))
                End If
            Next
        End If
        p.FadeState = FadeStateEnum.FadingIn
        p.SetLocation()
        p.Show()
        Return p
    End Function


    ''' <summary>
    ''' Lays out the labels again; it is called on every fade-state change.
    ''' </summary>
    Friend Sub SetLocation()

        UpdateLabelPos()

    End Sub


    ''' <summary>
    ''' Frees the slot, then closes the bound items. Errors are swallowed so that the base OnClosed
    ''' always runs.
    ''' </summary>
    Protected Overrides Sub OnClosed(e As System.EventArgs)
        Try
            ReleaseSlot()

            If m_item IsNot Nothing Then
                m_item.Close()
            End If
            ' The directly bound item is closed only while hidden, so a window the user has opened
            ' for it stays open.
            If m_bg_item IsNot Nothing AndAlso Not m_bg_item.Visible Then
                m_bg_item.Close()

            End If

        Catch ex As Exception

        End Try

        MyBase.OnClosed(e)
    End Sub

    ''' <summary>
    ''' Pausing here stops the auto-close countdown. The label and pin handlers call this too, so
    ''' hovering over them counts as being over the banner.
    ''' </summary>
    Protected Overrides Sub OnMouseEnter(e As System.EventArgs)

        Try
            m_over = True
            TimerAutoClose.Stop()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Restarts auto-close only when the banner is fully shown and no child control holds the
    ''' pointer. It also resets the close-button state: 3 becomes 0, and anything else becomes 1.
    ''' </summary>
    Protected Overrides Sub OnMouseLeave(e As System.EventArgs)

        Try

            m_over = False
            If Not m_overChild AndAlso AutoClose AndAlso FadeState = FadeStateEnum.Showing Then TimerAutoClose.Start()
            If ButtonCloseState <> 3 Then
                ButtonCloseState = 1
            Else
                ButtonCloseState = 0
            End If
            Invalidate(ButtonCloseRect)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Raises BeforeOpenItem first. If a handler marks it handled, opening is skipped.
    ''' AfterOpenItem is raised in every case.
    ''' </summary>
    Protected Overridable Sub OnOpenItem()

        Dim e As New ControlEventArg("BeforeOpenItem", Nothing)

        RaiseEvent BannerEvent(Me, e)

        ' A directly bound item is opened in place. An ID-only binding is opened through the
        ' portal, and its Closed event is routed to ItemClosed. Either way, the item is closed
        ' again if its default action left it hidden.
        If Not e.Handled Then

            If m_bg_item IsNot Nothing Then
                FadeOutAndClose()
                MustClose = True
                m_bg_item.InvokeDefaultAction()
                If Not m_bg_item.Visible Then
                    m_bg_item.Close()
                    m_bg_item = Nothing
                End If
            ElseIf m_item Is Nothing AndAlso m_itemID <> 0 Then

                FadeOutAndClose()
                MustClose = True

                Dim i = m_boi.Portal.OpenItem(m_itemID, BusinessItem.OpenStyle.Normal, m_boi)
                i.InvokeDefaultAction()
                AddHandler i.Closed, AddressOf ItemClosed
                If Not i.Visible Then i.Close()
            End If
        End If

        e = New ControlEventArg("AfterOpenItem", Nothing)

        RaiseEvent BannerEvent(Me, e)

    End Sub

    ''' <summary>
    ''' Handles a click in this order: the close button, then a pending close-button state, then the
    ''' sub-icons, then a generic Click event. Only if none of these consumes the click is the item
    ''' opened.
    ''' </summary>
    Protected Overrides Sub OnMouseUp(e As System.Windows.Forms.MouseEventArgs)
        Try
            If ButtonCloseRect.Contains(e.X, e.Y) Then
                ButtonClose_Click(Me, e)
            ElseIf ButtonCloseState = 0 Then
                ButtonCloseState = 1
                Cursor = Cursors.Hand
            Else

                If m_subIcons IsNot Nothing Then
                    For a As Integer = 0 To m_subIcons.Count - 1
                        Dim rct = GetIconRect(a)
                        If rct.Contains(e.X, e.Y) Then
                            Dim re As New ControlEventArg("CustomButtonClicked", Nothing)
                            re("Index") = a
                            RaiseEvent BannerEvent(Me, re)
                            If re.Handled Then Return
                        End If

                    Next
                End If

                Dim ev As New ControlEventArg("Click", Nothing)
                ev("Button") = e.Button
                ev("Event") = e

                RaiseEvent BannerEvent(Me, ev)
                If ev.Handled Then Return

                'Banner event
                If m_itemID = 0 AndAlso m_bg_item Is Nothing Then Return

                ' A single left click opens the item, unless it lands in the 48x48 bottom-left
                ' corner. A double click or a middle click fades the banner out. A single right
                ' click does nothing.
                If e.Clicks = 1 AndAlso e.Button = Windows.Forms.MouseButtons.Left Then

                    If e.X > 48 OrElse e.Y < 48 Then OnOpenItem()
                ElseIf e.Button <> MouseButtons.Right Then
                    FadeOutAndClose()
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Closing the item opened from the banner makes the banner close quickly.
    ''' </summary>
    Private Sub ItemClosed(item As BusinessItem)
        MustClose = True
        m_item = Nothing
    End Sub

    ''' <summary>
    ''' When an item is held, saves and closes it, ends the banner and hides the application menu.
    ''' </summary>
    Private Sub MenuClosed(sender As Object, e As System.EventArgs)

        If m_item IsNot Nothing Then
            Try
                m_item.SaveAndClose()
                MustClose = True

            Catch ex As Exception

            End Try
            m_item = Nothing
            Application.m_Menu.Hide()


        End If
    End Sub

    ''' <summary>
    ''' Passes the menu click to the held item, then saves and closes the item and ends the banner.
    ''' Errors are swallowed.
    ''' </summary>
    Private Sub MenuItemClicked(sender As OblaTec.BW2Browser.Tools.MenuItem, b As MouseButtons)

        If m_item IsNot Nothing Then
            Try
                m_item.MenusClickHandler(sender, b)
                m_item.SaveAndClose()
                MustClose = True
            Catch ex As Exception

            End Try

            m_item = Nothing
        End If


    End Sub

    Private Sub ButtonClose_Click(sender As Object, e As System.EventArgs)
        Try
            ' The first click starts a fast fade-out. A second click while that fade is still
            ' running closes the banner at once.
            If MustClose AndAlso TimerFade.Enabled Then Close() Else MustClose = True : Speed = 5
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Toggles auto-close; the AutoClose setter swaps the pin image and restarts or stops the
    ''' timer.
    ''' </summary>
    Private Sub ButtonPin_Click(sender As Object, e As System.EventArgs) Handles ButtonPin.Click
        Try
            AutoClose = Not AutoClose
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Shows the hover image only while auto-close is on, and pauses the countdown as for the form.
    ''' </summary>
    Private Sub ButtonPin_MouseEnter(sender As Object, e As EventArgs) Handles ButtonPin.MouseEnter
        Try
            If AutoClose Then ButtonPin.Image = img2
            m_overChild = True
            OnMouseEnter(e)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Re-applying AutoClose restores the normal pin image after the hover image.
    ''' </summary>
    Private Sub ButtonPin_MouseLeave(sender As Object, e As EventArgs) Handles ButtonPin.MouseLeave
        Try
            AutoClose = AutoClose
            m_overChild = False
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Clearing the reference keeps OnClosed from closing the item a second time.
    ''' </summary>
    Private Sub m_bg_item_Closed(sender As BusinessItem) Handles m_bg_item.Closed
        MustClose = True
        m_bg_item = Nothing
    End Sub

    ''' <summary>
    ''' m_overChild is set before OnMouseEnter so auto-close stays paused when the pointer moves
    ''' from the form onto the label.
    ''' </summary>
    Private Sub LabelFrom_MouseEnter(sender As Object, e As EventArgs) Handles LabelFrom.MouseEnter
        Try
            m_overChild = True
            OnMouseEnter(e)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub LabelFrom_MouseLeave(sender As Object, e As EventArgs) Handles LabelFrom.MouseLeave
        Try
            m_overChild = False
        Catch ex As Exception

        End Try
    End Sub

    Private Sub LabelBody_MouseEnter(sender As Object, e As EventArgs) Handles LabelBody.MouseEnter
        Try
            m_overChild = True
            OnMouseEnter(e)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub LabelBody_MouseLeave(sender As Object, e As EventArgs) Handles LabelBody.MouseLeave
        Try
            m_overChild = False
        Catch ex As Exception

        End Try
    End Sub

    Private Sub LabelSubject_MouseEnter(sender As Object, e As EventArgs) Handles LabelSubject.MouseEnter
        Try
            m_overChild = True
            OnMouseEnter(e)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub LabelSubject_MouseLeave(sender As Object, e As EventArgs) Handles LabelSubject.MouseLeave
        m_overChild = False
    End Sub

    ''' <summary>
    ''' The Showing notification is raised before the base call. The base call raises
    ''' VisibleChanged, which starts the fade.
    ''' </summary>
    Protected Overrides Sub OnVisibleChanged(e As System.EventArgs)
        Try
            If Visible Then
                Dim ev As New ControlEventArg("Showing", Nothing)
                RaiseEvent BannerEvent(Me, ev)
            End If
        Catch ex As Exception

        End Try

        MyBase.OnVisibleChanged(e)
    End Sub

    Private Sub LabelBody_MouseUp(sender As Object, e As MouseEventArgs) Handles LabelBody.MouseUp
        Try

            ' Forwards the release with the label's top-left corner instead of the real pointer
            ' position. With the body at (56,44), X is 56 > 48, so a single left click opens the
            ' item.
            OnMouseUp(New MouseEventArgs(e.Button, e.Clicks, LabelBody.Left, LabelBody.Top, e.Delta))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub LabelSubject_MouseUp(sender As Object, e As MouseEventArgs) Handles LabelSubject.MouseUp
        Try
            OnMouseUp(New MouseEventArgs(e.Button, e.Clicks, LabelSubject.Left, LabelSubject.Top, e.Delta))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub LabelFrom_MouseUp(sender As Object, e As MouseEventArgs) Handles LabelFrom.MouseUp
        Try
            OnMouseUp(New MouseEventArgs(e.Button, e.Clicks, LabelFrom.Left, LabelFrom.Top, e.Delta))
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Draws a raised edge: silver and white on the top and left, dark gray on the bottom and
    ''' right.
    ''' </summary>
    Protected Sub drawBorder(fx As Graphics)

        Dim w As Integer = Width - 1
        Dim h As Integer = Height - 1
        fx.DrawLine(Pens.Silver, 0, 0, w, 0)
        fx.DrawLine(Pens.White, 0, 1, w, 1)
        fx.DrawLine(Pens.Silver, 0, 0, 0, h)
        fx.DrawLine(Pens.White, 1, 1, 1, h)
        fx.DrawLine(Pens.DarkGray, 1, h - 1, w - 1, h - 1)
        fx.DrawLine(Pens.DarkGray, w - 1, 1, w - 1, h - 1)

    End Sub


    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)

        Dim r = ClientRectangle
        ' Extending the gradient 30 px above the client area makes the visible top start partway
        ' into the blend instead of pure DodgerBlue.
        r.Y -= 30
        r.Height += 30
        Dim b As New LinearGradientBrush(r, Color.DodgerBlue, Color.WhiteSmoke, LinearGradientMode.Vertical)
        r.Y += 30
        r.Height -= 30
        e.Graphics.FillRectangle(b, r)
        b.Dispose()
        drawBorder(e.Graphics)

        If m_ShowClose Then
            Dim state As Integer = 1
            If ButtonCloseState <> 0 Then state = ButtonCloseState
            DrawThemeBackground(e.Graphics, 18, state, ButtonCloseRect)
        End If

    End Sub

    ''' <summary>
    ''' Pressing on the close button sets state 3 and repaints only the button.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        If ButtonCloseRect.Contains(e.X, e.Y) Then
            ButtonCloseState = 3
            Invalidate(ButtonCloseRect)
        End If

    End Sub

    ''' <summary>
    ''' Moving onto the close button changes state 1 to 2 and 0 to 3. Moving off it changes 2 to 1
    ''' and 3 to 0. The cursor is the default arrow over the button and the hand elsewhere.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)

        If ButtonCloseRect.Contains(e.X, e.Y) Then

            Cursor = Cursors.Default

            If ButtonCloseState = 1 Then
                ButtonCloseState = 2
                Invalidate(ButtonCloseRect)
            ElseIf ButtonCloseState = 0 Then
                ButtonCloseState = 3
                Invalidate(ButtonCloseRect)
            End If
        Else
            If ButtonCloseState = 2 Then
                ButtonCloseState = 1
                Invalidate(ButtonCloseRect)
                Cursor = Cursors.Hand
            ElseIf ButtonCloseState = 3 Then
                ButtonCloseState = 0
                Invalidate(ButtonCloseRect)
            End If
        End If

        ' Repaints the invalidated button area at once instead of waiting for the next paint
        ' message.
        Update()

        MyBase.OnMouseMove(e)

    End Sub

End Class
End Namespace
