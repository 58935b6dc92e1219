' A borderless, always-on-top balloon form that attaches to a control and shows an icon, a bold
' title and read-only rich text inside a rounded body with a pointed tail aimed at that control.
' Setting RelatedControl hooks the location, size and visibility events of every container from
' the control's box up to the top parent, so any change runs UpdatePosition. UpdatePosition picks
' which side the balloon sits on, moves the form and rebuilds its clipping region through
' SetRegion and GetShape. SetVisibleCore combines the requested visibility with whether the
' control is currently hidden, so the balloon can vanish and reappear with its control.
Imports OblaTec.BW2Browser.Controls.Products
Imports OblaTec.BW2Browser.Controls
Imports System.Drawing.Drawing2D

Namespace Forms
Public Class BalloonForm

#Region "PRIVATE Members"
    ''' <summary>
    ''' Padding between the form edge and its contents, used by the Resize layout, Paint and
    ''' AdjustSize.
    ''' </summary>
    Private m_BorderSize As Integer = 5
    Private m_Distance As Integer = 2
    Private m_RTFLeftBorder As Integer = 0
    Private m_CloseRect As Rectangle
    Private m_CloseState As ButtonState

    Private m_Draw As Drawing
    Private m_FocusBrush As Brush
    Private m_PressedFocusBrush As Brush

    Private m_App As Application
    ''' <summary>
    ''' Corner radius of the balloon body, passed to GetShape as rr.
    ''' </summary>
    Private m_BalloonRound As Integer = 4
    ''' <summary>
    ''' Height of the band at the top and the bottom kept free for the tail; the body lies between
    ''' the two bands.
    ''' </summary>
    Private m_BalloonDistance As Integer = 16
    ''' <summary>
    ''' Tail offsets from the left (or from the right when m_AnchorRight is set): base start, tip,
    ''' base end. With 40/56/56 and rr 4 the tail runs from x=44 to a tip at x=60 and returns
    ''' straight back at x=60.
    ''' </summary>
    Private m_BalloonX1 As Integer = 40
    Private m_BalloonX2 As Integer = 56
    Private m_BalloonX3 As Integer = 56
    ''' <summary>
    ''' Set by UpdatePosition and read by GetShape to mirror the tail horizontally and to move it to
    ''' the top edge.
    ''' </summary>
    Private m_AnchorRight As Boolean
    Private m_AnchorBottom As Boolean
    Private m_AutoClose As Boolean
    Private m_IconType As Icon
    Private m_IconCloseActive As Icon
    Private m_IconClosePassive As Icon

    Private WithEvents m_control As Forms.Control
    Private WithEvents m_box As BW2PictureBox
    ''' <summary>
    ''' Containers from the related control's box up through each Parent, kept so their handlers can
    ''' be removed when the control changes.
    ''' </summary>
    Private m_boxChain As New ArrayList

    Private m_width As Integer
    Private m_userObject As Object
    Private WithEvents m_RefreshTimerWin2000Bug As Timer

    Public Sub New(ByVal App As Application, ByVal IconType As Icon, Optional ByVal width As Integer = 300)
        MyBase.New()
        m_width = width
        m_App = App

        ' Fires once, shortly after the balloon is visible, to force a repaint; the Tick handler
        ' then disposes it.
        m_RefreshTimerWin2000Bug = New Timer
        m_RefreshTimerWin2000Bug.Interval = 1000

        TopMost = True
        m_IconCloseActive = App.Portal.Images.GetIcon("BalloonCloseOrange")
        m_IconClosePassive = App.Portal.Images.GetIcon("BalloonCloseGray")

        ' Falls back to the orange icon, so picNC_Paint always gets an icon as long as the active
        ' one loaded.
        If m_IconClosePassive Is Nothing Then
            m_IconClosePassive = m_IconCloseActive
        End If


        m_IconType = IconType

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        ShowInTaskbar = False

        ' m_Draw paints straight onto the Graphics passed to StartSession, with no memory bitmap
        ' in between.
        m_Draw = New Drawing(Skin.FormSkin.DrawColor)
        m_Draw.UseMemBitmap = False
        m_FocusBrush = New SolidBrush(Skin.FormSkin.FocusBrushColor)
        m_PressedFocusBrush = New SolidBrush(Skin.FormSkin.PressedFocusBrushColor)


        RTFBox.ReadOnly = True
        RTFBox.AutoSize = True


        RTFBox.AcceptsTab = False
        RTFBox.BulletIndent = 40
        RTFBox.WordWrap = True
        picNC.BackColor = Skin.FormSkin.PicNCBackColor
        RTFBox.BackColor = Skin.FormSkin.RTFBoxBackColor
        RTFBox.ForeColor = Skin.FormSkin.RTFBoxForeColor


        Size = New Size(300, 200)
        Location = New Point(0, 0)

        ' Clips the form to the balloon outline right away, using the initial 300x200 size.
        SetRegion()
        m_RefreshTimerWin2000Bug.Enabled = True
    End Sub

#Region "PUBLIC Members"
    Public Property UserObject() As Object
        Get
            Return m_userObject
        End Get
        Set(ByVal Value As Object)
            m_userObject = Value
        End Set
    End Property

    Public Property AutoClose() As Boolean
        Get
            Return m_AutoClose
        End Get
        Set(ByVal Value As Boolean)
            m_AutoClose = Value
        End Set
    End Property
#End Region

#End Region

#Region "METHODS Form"

#Region "METHODS Form Events"

    Private Sub BalloonForm_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        Try
            HideBalloon()
        Catch ex As Exception
            'Nothing
        End Try
    End Sub

    Private Sub BalloonForm_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Try
            If Not picNC Is Nothing Then
                ' Places the 16x16 close glyph in the top-right corner, just below the upper tail
                ' band.
                picNC.Location = New Point(Size.Width - 16 - m_BorderSize, m_BalloonDistance + +m_BorderSize)
                picNC.Size = New Size(16, 16)
            End If

            If Not RTFBox Is Nothing Then
                ' The text box starts 24 px below the top of the body, leaving room for the icon
                ' and title row, and its height loses both tail bands.
                RTFBox.Location = New Point(m_BorderSize + m_RTFLeftBorder, m_BorderSize + m_BalloonDistance + 24)
                RTFBox.Size = New Size(ClientSize.Width - (2 * m_BorderSize) - m_RTFLeftBorder, ClientSize.Height - (2 * m_BorderSize) - (2 * m_BalloonDistance) - 24)
            End If

            ' Hover and pressed overlay, in picNC coordinates, filled on top of the close icon by
            ' picNC_Paint.
            m_CloseRect = New Rectangle(2, 2, 12, 12)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BalloonForm_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        Try
            ' Activating the balloon hides the application's shared menu so the two don't overlap.
            If Application.m_Menu IsNot Nothing Then
                Application.m_Menu.Hide()
            End If
        Catch ex As Exception
            'nothing
        End Try
    End Sub

    Private Sub BalloonForm_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        Try
            ' OnPaintBackground does nothing, so this fill is the only background; the region set
            ' by SetRegion trims it to the balloon shape.
            m_Draw.StartSession(e.Graphics, New Point(0, 0), Size)
            m_Draw.Brush = New SolidBrush(Skin.FormSkin.DrawColor)

            m_Draw.FillRectangle(0, 0, Width, Height)

            m_Draw.DrawPicture(New Point(m_BorderSize, m_BorderSize + m_BalloonDistance), m_IconType)

            m_Draw.Font = New Font("Tahoma", 8, FontStyle.Bold)
            m_Draw.FontBrush = New SolidBrush(Skin.FormSkin.FontBrushColor)
            ' The title starts 21 px right of the border, to the right of the icon drawn just
            ' above.
            m_Draw.DrawString(21 + m_BorderSize + m_RTFLeftBorder, m_BalloonDistance + m_BorderSize + 2, Text)

            'draw border arround control
            Dim drawPen As New Pen(Color.Black, 2)
            m_Draw.GetGraphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality
            m_Draw.GetGraphics.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality
            m_Draw.GetGraphics.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.Bilinear

            Dim Ballonheight As Integer = m_BalloonDistance
            Dim Ballonrr As Integer = m_BalloonRound

            Dim GP As GraphicsPath = New GraphicsPath
            ' ri=1 pulls the left arcs and shrinks the radius by one so the 2 px outline stays
            ' inside the clipping region built with ri=0.
            GetShape(GP, Ballonheight, Ballonrr, 1)
            m_Draw.GetGraphics.DrawPath(drawPen, GP)

            GP.Dispose()
            drawPen.Dispose()

            ' A new font is created on every paint, so it is disposed here and the reference
            ' cleared before the session ends.
            m_Draw.Font.Dispose()
            m_Draw.Font = Nothing
            m_Draw.EndSession()

            picNC.Refresh()
            RTFBox.Refresh()
        Catch ex As Exception
            'nothing
        End Try
    End Sub

    Private Sub picNC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picNC.MouseDown
        Try
            If e.Button = System.Windows.Forms.MouseButtons.Left Then
                ' Pressing registers only after a MouseMove has set mouseOver; from the none state
                ' the press is ignored.
                If m_CloseState <> ButtonState.none Then
                    m_CloseState = ButtonState.pressed
                    picNC.Refresh()
                End If
            End If
        Catch ex As Exception
            'nothing
        End Try
    End Sub

    Private Sub picNC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picNC.MouseUp
        Try
            If m_CloseState <> ButtonState.none Then
                Dim oldState As ButtonState = m_CloseState
                m_CloseState = ButtonState.mouseOver
                picNC.Refresh()
                ' The balloon closes only when a press started on the glyph and the button is
                ' released over it; MouseLeave in between resets the state to none.
                If oldState = ButtonState.pressed Then
                    Close()
                End If
            End If
        Catch ex As Exception
            'nothing
        End Try
    End Sub

    Private Sub picNC_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picNC.MouseMove
        Try
            Dim oldState As ButtonState = m_CloseState
            ' Moving only lifts the state from none to mouseOver; it never changes pressed, so
            ' dragging inside the glyph keeps the press.
            If m_CloseState = ButtonState.none Then
                m_CloseState = ButtonState.mouseOver
            End If
            If m_CloseState <> oldState Then
                picNC.Refresh()
            End If
        Catch ex As Exception
            'nothing
        End Try
    End Sub

    Private Sub picNC_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles picNC.MouseLeave
        Try
            If m_CloseState <> ButtonState.none Then
                m_CloseState = ButtonState.none
                picNC.Refresh()
            End If
        Catch ex As Exception
            'nothing
        End Try
    End Sub

    Private Sub picNC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picNC.Paint
        Dim focusBrush As Brush = Nothing
        Try
            If m_CloseState = ButtonState.none Then
                e.Graphics.DrawIcon(m_IconClosePassive, 0, 0)
            Else
                e.Graphics.DrawIcon(m_IconCloseActive, 0, 0)
            End If

            ' The state picks the overlay brush: m_FocusBrush while hovering, m_PressedFocusBrush
            ' while pressed.
            If m_CloseState <> ButtonState.none Then
                If m_CloseState = ButtonState.mouseOver Then
                    focusBrush = m_FocusBrush
                ElseIf m_CloseState = ButtonState.pressed Then
                    focusBrush = m_PressedFocusBrush
                End If
                e.Graphics.FillRectangle(focusBrush, m_CloseRect)
            End If
        Catch ex As Exception
            'nothing
        End Try
    End Sub


#End Region

#End Region

#Region "METHODS Popup proces"
    Public Property BalloonWidth() As Integer
        Get
            Return m_width
        End Get
        Set(ByVal Value As Integer)
            ' Re-measures only when the width actually changes, since AdjustSize depends on text
            ' wrapping at that width.
            If Value <> m_width Then
                m_width = Value
                AdjustSize()
            End If
        End Set
    End Property

    Public Property RelatedControl() As Forms.Control
        Get
            Return m_control
        End Get
        Set(ByVal Value As Forms.Control)
            Dim ctrl As System.Windows.Forms.Control
            ' The old chain is unhooked first so containers of a previous control stop
            ' repositioning this balloon.
            For Each ctrl In m_boxChain
                RemoveHandler ctrl.LocationChanged, AddressOf Me.m_boxChain_UpdatePosition
                RemoveHandler ctrl.SizeChanged, AddressOf Me.m_boxChain_UpdatePosition
                RemoveHandler ctrl.VisibleChanged, AddressOf Me.m_boxChain_UpdatePosition
            Next
            m_boxChain.Clear()
            m_TempInvisible = False
            ' This also clears m_visible through SetVisibleCore, so UpdatePosition will not show
            ' the balloon; the caller has to show it after assigning a control.
            Visible = False


            m_control = Value
            m_box = Nothing
            Owner = Nothing
            If Not m_control Is Nothing Then
                ctrl = m_control.Container.Box
                ' Walks from the control's box to the topmost parent, hooking each level, because
                ' moving any ancestor moves the control on screen.
                Do Until ctrl Is Nothing
                    m_boxChain.Add(ctrl)
                    AddHandler ctrl.LocationChanged, AddressOf Me.m_boxChain_UpdatePosition
                    AddHandler ctrl.SizeChanged, AddressOf Me.m_boxChain_UpdatePosition
                    AddHandler ctrl.VisibleChanged, AddressOf Me.m_boxChain_UpdatePosition
                    ctrl = ctrl.Parent
                Loop
                Try
                    ' Owns the balloon by the form hosting the control and copies its TopMost; if
                    ' that lookup throws, Owner stays Nothing.
                    Owner = m_control.GetRootHost.GetForm
                    TopMost = Owner.TopMost
                Catch
                End Try

                UpdatePosition()
            End If
        End Set
    End Property

    Friend Sub AdjustSize()
        ' Sets the final width with a small height first, so the text box wraps at that width
        ' before its text end is measured.
        Size = New Size(m_width, 32)

        ' Fixed overhead: 2*16 tail bands + 2*4 corners + 2*5 borders = 50 px, plus 32 for the
        ' title row below.
        Dim newHeight As Integer = (m_BalloonDistance * 2) + (m_BalloonRound * 2) + (m_BorderSize * 2)
        Dim pnt As Point = RTFBox.GetPositionFromCharIndex(RTFBox.TextLength)

        newHeight += (32 + pnt.Y)
        ' Caps the height at a third of the screen's working area. Example: the text ends at Y=40
        ' gives 50+32+40=122; a 1040 px working area allows 346, so the height stays 122.
        newHeight = Math.Min(Screen.GetWorkingArea(Location).Height \ 3, newHeight)

        Size = New Size(m_width, newHeight)
        UpdatePosition()
    End Sub

    Private Sub SetRegion()
        Dim Ballonheight As Integer = m_BalloonDistance
        Dim Ballonrr As Integer = m_BalloonRound

        Dim GP As GraphicsPath = New GraphicsPath
        GetShape(GP, Ballonheight, Ballonrr)
        ' Rebuilds the region from the current size and anchors; UpdatePosition calls this after
        ' every move because the tail may switch sides.
        Invalidate()
        Region = New Region(GP)
        GP.Dispose()
        Refresh()
    End Sub

    Private Sub UpdatePosition()

        Try
            ' must_show is set only when the balloon was requested visible and the control's
            ' hidden state has just flipped; Show then goes through SetVisibleCore, which keeps it
            ' hidden if the control is now hidden.
            Dim hidden As Boolean = m_control.IsHidden
            Dim must_show As Boolean
            If m_visible = True Then
                If Not hidden AndAlso m_TempInvisible Then
                    must_show = True
                ElseIf hidden AndAlso Not m_TempInvisible Then
                    must_show = True
                End If
            End If
            m_TempInvisible = hidden


            ' Screen position of the control's top-left corner; with a caption, the anchor moves
            ' to where the input part starts.
            Dim pnt As Point = m_control.Container.Box.PointToScreen(m_control.Position)
            Dim ctrlSize As Size = m_control.Size
            If TypeOf m_control Is ICaptionControl Then
                pnt.X += CType(m_control, ICaptionControl).CaptionWidth
                ctrlSize.Width -= CType(m_control, ICaptionControl).CaptionWidth
            End If

            Dim WorkingArea As Rectangle = Screen.GetWorkingArea(pnt)
            m_AnchorRight = False
            ' Flips to the left side when the balloon would come within 20 px of the right edge.
            ' Example: X=1800, width 300, right edge 1920: 2100 > 1900, so X = 1800-300+10+56 =
            ' 1566.
            If pnt.X + Width > WorkingArea.Right - 20 Then
                m_AnchorRight = True
                pnt.X = pnt.X - Width + 10 + m_BalloonX2
                If pnt.X < 20 Then
                    m_AnchorRight = False
                    pnt.X = 20
                End If
            Else
                ' Shifts left by 46 so the tail tip, 60 px from the form's left edge, lands 14 px
                ' to the right of the control's left edge.
                pnt.X += 10 - m_BalloonX2
            End If

            m_AnchorBottom = False
            ' The balloon sits above the control by default; with too little room above it goes
            ' below, tail on top, and is clamped to the bottom of the working area.
            If pnt.Y - Height < WorkingArea.Top Then
                m_AnchorBottom = True
                pnt.Y += ctrlSize.Height
                If pnt.Y + Height > WorkingArea.Bottom Then
                    pnt.Y = WorkingArea.Bottom - Height
                End If
            Else
                pnt.Y -= Height
            End If

            Location = pnt
            SetRegion()
            If must_show Then
                Show()
            End If
        Catch
            HideBalloon()
        End Try

    End Sub

    Private Sub GetShape(ByVal GP As GraphicsPath, ByVal h As Integer, ByVal rr As Integer, Optional ByVal ri As Integer = 0)
        ' ri moves the left arcs inward and shrinks the radius; the right arcs stay at the edge
        ' with the smaller radius.
        Dim r As Integer = rr - ri
        Dim x1 As Integer = m_BalloonX1 + rr
        Dim x2 As Integer = m_BalloonX2 + rr
        Dim x3 As Integer = m_BalloonX3 + rr
        ' When anchored right, the tail offsets are measured from the right edge instead.
        If m_AnchorRight Then
            x1 = Size.Width - x1
            x2 = Size.Width - x2
            x3 = Size.Width - x3
        End If
        ' The top edge is traced right to left and the bottom edge left to right, so x1 and x3 are
        ' swapped whenever their order would run against that direction.
        If m_AnchorBottom = True Xor m_AnchorRight = True Then
            Dim temp As Integer = x1
            x1 = x3
            x3 = temp
        End If

        ' The path starts at the bottom-right corner, climbs the right side, and continues
        ' counterclockwise around the body.
        GP.AddArc(Size.Width - 1 - (r * 2), Size.Height - h - (r * 2), r * 2, r * 2, 90, -90)
        GP.AddLine(Size.Width - 1, Size.Height - h - rr, Size.Width - 1, h + rr)

        GP.AddArc(Size.Width - 1 - (r * 2), h, r * 2, r * 2, 0, -90)

        If m_AnchorBottom Then
            ' Anchored below the control: the tail rises from the top band to y=0 between x1 and
            ' x3.
            GP.AddLine(Size.Width - 1 - r, h, x1, h)
            GP.AddLine(x1, h, x2, 0)
            GP.AddLine(x2, 0, x3, h)
            GP.AddLine(x3, h, r, h)
        Else
            GP.AddLine(Size.Width - 1 - r, h, r, h)
        End If

        GP.AddArc(ri, h, r * 2, r * 2, 270, -90)
        GP.AddLine(0, h + rr, 0, Size.Height - h - rr)
        GP.AddArc(ri, Size.Height - h - (r * 2), r * 2, r * 2, 180, -90)

        If m_AnchorBottom Then
            GP.AddLine(r, Size.Height - h, Size.Width - r - 1, Size.Height - h)
        Else
            ' Anchored above: the tail drops from the bottom band to the last pixel row. Example
            ' at width 300: from (44,H-16) down to (60,H-1) and back up at x=60.
            GP.AddLine(r, Size.Height - h, x1, Size.Height - h)
            GP.AddLine(x1, Size.Height - h, x2, Size.Height - 1)
            GP.AddLine(x2, Size.Height - 1, x3, Size.Height - h)
            GP.AddLine(x3, Size.Height - h, Size.Width - r - 1, Size.Height - h)
        End If
    End Sub

    Protected Overloads Overrides Sub OnClosed(ByVal e As EventArgs)
        Try
            MyBase.OnClosed(e)
            ' Clearing the control unhooks every container handler so closed balloons no longer
            ' receive move events.
            RelatedControl = Nothing
            If Not m_RefreshTimerWin2000Bug Is Nothing Then
                m_RefreshTimerWin2000Bug.Enabled = False
                m_RefreshTimerWin2000Bug.Dispose()
                m_RefreshTimerWin2000Bug = Nothing
            End If
            MyBase.Dispose()
        Catch
            'Nothing
        End Try
    End Sub

    Private Sub HideBalloon()
        Visible = False
        ' Resets the hidden flag so a later Show is not suppressed by a stale state.
        m_TempInvisible = False

        If AutoClose Then
            Close()
        End If
    End Sub

    Private Sub RTFBox_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles RTFBox.MouseDown
        Try
            HideBalloon()
        Catch ex As Exception
            'Nothing
        End Try
    End Sub

    Private Sub m_control_Move(ByVal sender As Forms.Control, ByRef Position As System.Drawing.Point, ByRef Size As System.Drawing.Size) Handles m_control.Move
        UpdatePosition()
    End Sub

    Private Sub m_control_Resize(ByVal sender As Forms.Control, ByRef Position As System.Drawing.Point, ByRef Size As System.Drawing.Size) Handles m_control.Resize
        UpdatePosition()
    End Sub

    Private Sub m_control_DeActivate(ByVal sender As Forms.Control, ByVal NextActive As Forms.Control) Handles m_control.DeActivate
        ' Only the balloon registered as Forms.Control.m_BalloonForm reacts to the field losing
        ' focus.
        If Forms.Control.m_BalloonForm Is Me Then
            HideBalloon()
        End If
    End Sub

    ''' <summary>
    ''' Repositions only when the changed container is visible and the control still exists.
    ''' </summary>
    Private Sub m_boxChain_UpdatePosition(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If DirectCast(sender, System.Windows.Forms.Control).Visible Then
                If Not m_control Is Nothing AndAlso Not m_control.Disposed Then
                    UpdatePosition()
                End If
            End If
        Catch
            'Nothing
        End Try
    End Sub

    Private Sub m_control_Hide(ByVal sender As Forms.Control) Handles m_control.Hide
        ' Closing already clears RelatedControl inside OnClosed; this second clear unhooks again
        ' if Close did not get that far.
        Close()
        RelatedControl = Nothing
    End Sub

    Protected Overrides Sub OnPaintBackground(ByVal pevent As PaintEventArgs)
        'don't paint the background!
    End Sub

    ''' <summary>
    ''' m_visible records the visibility last asked for; m_TempInvisible records whether the related
    ''' control was hidden at the last UpdatePosition.
    ''' </summary>
    Dim m_visible As Boolean
    Dim m_TempInvisible As Boolean
    Protected Overrides Sub SetVisibleCore(ByVal value As Boolean)
        m_visible = value
        ' The form is really shown only when it is asked to be visible and the control is not
        ' hidden.
        MyBase.SetVisibleCore(value And Not m_TempInvisible)
    End Sub

    Private Sub m_RefreshTimerWin2000Bug_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles m_RefreshTimerWin2000Bug.Tick
        On Error Resume Next

        ' Runs its work once: after the first tick on which the form is visible it refreshes, then
        ' disables and drops the timer.
        If Me.Visible AndAlso Not m_RefreshTimerWin2000Bug Is Nothing Then
            m_RefreshTimerWin2000Bug.Enabled = False
            Me.Refresh()
            Me.Invalidate()
            m_RefreshTimerWin2000Bug.Dispose()
            m_RefreshTimerWin2000Bug = Nothing
        End If
    End Sub
#End Region

End Class
End Namespace
