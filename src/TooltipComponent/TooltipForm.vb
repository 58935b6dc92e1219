' Draws a borderless topmost tooltip window that never takes focus, shaped as a plain rectangle, a
' rounded rectangle or a balloon with a pointing tip. Content panels stack top-down inside an
' auto-sizing inner panel, so the form grows to fit them. Every size change rebuilds the cached
' outline path and the window region. Painting fills that outline with an optional gradient,
' strokes the border, and then hands off to the owning tooltip. Init must run after the tooltip's
' style and anchor are set, because padding and the tip side depend on both.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

Public Enum AnchorStyle
    Top
    Bottom
    Left
    Right
End Enum

Public Enum TooltipStyle
    Rectangle
    Rounded
    Balloon
End Enum

Public Class TooltipForm

    Public Enum ClassStyles
        CS_VREDRAW = &H1
        CS_HREDRAW = &H2
        CS_DBLCLKS = &H8
        CS_OWNDC = &H20
        CS_CLASSDC = &H40
        CS_PARENTDC = &H80
        CS_NOCLOSE = &H200
        CS_SAVEBITS = &H800
        CS_BYTEALIGNCLIENT = &H1000
        CS_BYTEALIGNWINDOW = &H2000
        CS_GLOBALCLASS = &H4000
        CS_IME = &H10000
        CS_DROPSHADOW = &H20000
    End Enum

    Private Const WM_MOUSEACTIVATE As Integer = &H21
    Private Const MA_NOACTIVATE As Integer = &H3

    Private m_Tooltip As Tooltip
    ''' <summary>
    ''' Corner radius in pixels; corner arcs use a bounding square of twice this size.
    ''' </summary>
    Private m_Radius As Integer = 4
    ''' <summary>
    ''' Base distance of the balloon tip along its edge; the tooltip's own offset is added to it in
    ''' GetBalloonPath.
    ''' </summary>
    Friend m_AnchorOffset As Integer = 30
    ''' <summary>
    ''' Cached outline, built lazily by GetPath and disposed by Reset.
    ''' </summary>
    Private m_Path As GraphicsPath
    Private m_BorderPen As New Pen(Color.Black)
    Private Const HWND_TOPMOST As Integer = -1
    Private Const SWP_NOACTIVATE As Integer = &H10
    Private Const SWP_NOMOVE As Integer = &H2
    Private Const SWP_NOSIZE As Integer = &H1

    <DllImport("user32.dll")>
    Protected Shared Function SetWindowPos(ByVal hWnd As IntPtr,
        ByVal hWndInsertAfter As Integer, ByVal X As Integer, ByVal Y As Integer,
        ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As Integer
    ) As Boolean
    End Function

    Private ReadOnly Property BalloonAnchor As AnchorStyle
        Get
            Return m_Tooltip.m_EffectiveAnchor
        End Get
    End Property

    Private ReadOnly Property BalloonTipSize As Integer
        Get
            Return m_Tooltip.BalloonTipSize
        End Get
    End Property

    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides ReadOnly Property CreateParams() As System.Windows.Forms.CreateParams
        Get
            Dim ret As CreateParams = MyBase.CreateParams

            Dim ver As Version = Environment.OSVersion.Version

            ' The drop-shadow class style is added only on OS version 5.1 or later.
            If ver.Major > 5 OrElse (ver.Major = 5 AndAlso ver.Minor > 0) Then
                ret.ClassStyle = ret.ClassStyle Or ClassStyles.CS_DROPSHADOW
            End If

            ret.Style = &H30
            ret.ExStyle = ret.ExStyle Or &H80
            Return ret
        End Get
    End Property

    Public Sub New(ByVal tooltip As Tooltip)
        MyBase.Text = "TooltipForm"
        m_Tooltip = tooltip

        ' The transparent inner panel lets the form's gradient show through, and its
        ' shrink-wrapping lets the form's AutoSize track the stacked panels.
        m_Panel.FlowDirection = FlowDirection.TopDown
        m_Panel.AutoSizeMode = AutoSizeMode.GrowAndShrink
        m_Panel.AutoSize = True
        m_Panel.Margin = New Padding(0)
        m_Panel.Padding = New Padding(0)
        m_Panel.BackColor = Color.Transparent

        Controls.Add(m_Panel)
        Me.Padding = New Padding(m_Radius)

        Me.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.AutoSize = True
        Me.DoubleBuffered = True
    End Sub

    <Diagnostics.Conditional("DEBUG")>
    Private Sub DebugBorders(ByVal controls As Control.ControlCollection)
        For Each ctl As Control In controls
            If TypeOf ctl Is Panel Then
                CType(ctl, Panel).BorderStyle = Windows.Forms.BorderStyle.FixedSingle
            ElseIf TypeOf ctl Is Label Then
                CType(ctl, Label).BorderStyle = Windows.Forms.BorderStyle.FixedSingle
            End If

            Dim count As Integer = ctl.Controls.Count
        Next ctl
    End Sub

    ''' <summary>
    ''' Adding half the radius turns the default radius 4 into 2 extra pixels per side; for example,
    ''' a padding of 5 becomes 7.
    ''' </summary>
    Public Sub Init()
        ' The rounded and balloon styles add half the radius to each side of the tooltip padding.
        Dim tooltipPadding As Padding = m_Tooltip.Padding

        If m_Tooltip.Style = TooltipStyle.Balloon Then
            tooltipPadding = New Padding(CInt(tooltipPadding.Left + (m_Radius / 2)), CInt(tooltipPadding.Top + (m_Radius / 2)), CInt(tooltipPadding.Right + (m_Radius / 2)), CInt(tooltipPadding.Bottom + (m_Radius / 2)))

            ' The balloon tip sits on the side opposite the anchor name, so that side gets the tip
            ' size as extra room. Anchor Bottom puts the tip on top.
            Select Case BalloonAnchor
                Case AnchorStyle.Bottom
                    tooltipPadding.Top += m_Tooltip.BalloonTipSize
                Case AnchorStyle.Top
                    tooltipPadding.Bottom += m_Tooltip.BalloonTipSize
                Case AnchorStyle.Left
                    tooltipPadding.Right += m_Tooltip.BalloonTipSize
                Case AnchorStyle.Right
                    tooltipPadding.Left += m_Tooltip.BalloonTipSize
            End Select

            Me.Padding = tooltipPadding
        ElseIf m_Tooltip.Style = TooltipStyle.Rounded Then
            Me.Padding = New Padding(CInt(tooltipPadding.Left + (m_Radius / 2)), CInt(tooltipPadding.Top + (m_Radius / 2)), CInt(tooltipPadding.Right + (m_Radius / 2)), CInt(tooltipPadding.Bottom + (m_Radius / 2)))
        Else
            Me.Padding = tooltipPadding
        End If

        ' Reading Handle forces window creation. The flags raise the window to topmost without
        ' moving, resizing or activating it.
        SetWindowPos(Handle, HWND_TOPMOST, 0, 0, 0, 0, SWP_NOACTIVATE Or SWP_NOMOVE Or SWP_NOSIZE)
    End Sub

    ''' <summary>
    ''' The rectangle is inset to Width-1 and Height-1 so the 1-pixel border stroke stays inside the
    ''' window.
    ''' </summary>
    Private Function GetPath() As GraphicsPath
        If m_Path Is Nothing Then
            m_Path = New GraphicsPath()

            If m_Tooltip.Style = TooltipStyle.Rectangle Then
                m_Path.AddRectangle(New Rectangle(0, 0, Width - 1, Height - 1))
            ElseIf m_Tooltip.Style = TooltipStyle.Rounded Then
                m_Path.StartFigure()
                ' Four corner arcs go clockwise from the top-left. CloseFigure joins them with
                ' straight edges.
                m_Path.AddArc(0, 0, m_Radius * 2, m_Radius * 2, 180, 90)
                m_Path.AddArc(Width - (m_Radius * 2) - 1, 0, m_Radius * 2, m_Radius * 2, 270, 90)
                m_Path.AddArc(Width - (m_Radius * 2) - 1, Height - (m_Radius * 2) - 1, m_Radius * 2, m_Radius * 2, 0, 90)
                m_Path.AddArc(0, Height - (m_Radius * 2) - 1, m_Radius * 2, m_Radius * 2, 90, 90)
                m_Path.CloseFigure()
            ElseIf m_Tooltip.Style = TooltipStyle.Balloon Then
                ' The balloon outline is built separately, so the empty path just created is
                ' replaced.
                m_Path.Dispose()
                m_Path = GetBalloonPath()
            End If
        End If

        Return m_Path
    End Function

    Private Function GetBalloonPath() As GraphicsPath
        Dim path As New GraphicsPath()
        ' rc holds the top-left corners of the corner-arc boxes, so rc.Right + elip reaches the
        ' far edge. With Width 100 and radius 4, rc.Width is 91 and the right arcs span x 91 to
        ' 99.
        Dim rc As New Rectangle(0, 0, Width - (m_Radius * 2) - 1, Height - (m_Radius * 2) - 1)
        Dim elip As Integer = m_Radius * 2
        ' With the default base of 30 and a tooltip offset of 0, the tip starts 30 pixels from
        ' rc.Left.
        Dim offset As Integer = m_AnchorOffset + m_Tooltip.m_AnchorOffset

        path.StartFigure()

        ' The body rectangle shrinks by the tip size on the tip side; for Bottom and Right it also
        ' shifts away from that side.
        Select Case BalloonAnchor
            Case AnchorStyle.Bottom
                rc.Y = BalloonTipSize
                rc.Height -= BalloonTipSize
            Case AnchorStyle.Left
                rc.Width -= BalloonTipSize
            Case AnchorStyle.Right
                rc.X = BalloonTipSize
                rc.Width -= BalloonTipSize
            Case AnchorStyle.Top
                rc.Height -= BalloonTipSize
        End Select

        path.AddArc(rc.Left, rc.Top, elip, elip, 180, 90)

        If BalloonAnchor = AnchorStyle.Bottom Then
            ' When the tip lies in the left half, its vertical edge is on the left and it slants
            ' right; otherwise it is mirrored. Example: rc.Width 91 gives a half of 45.5, and an
            ' offset of 30 takes the first branch.
            If offset < (rc.Width / 2) Then
                AddPoints(path, rc.Left + offset, rc.Y, rc.Left + offset, 0, rc.Left + offset + BalloonTipSize, rc.Top)
            Else
                AddPoints(path, rc.Left + offset - BalloonTipSize, rc.Y, rc.Left + offset, 0, rc.Left + offset, rc.Top)
            End If
        End If

        path.AddArc(rc.Right, rc.Top, elip, elip, 270, 90)

        If BalloonAnchor = AnchorStyle.Left Then
            ' The tip on the right edge points outward by the tip size, starting at rc.Top +
            ' offset.
            AddPoints(path, rc.Right + elip, rc.Top + offset, rc.Right + BalloonTipSize + elip, rc.Top + offset, rc.Right + elip, rc.Top + offset + BalloonTipSize)
        End If

        path.AddArc(rc.Right, rc.Bottom, elip, elip, 0, 90)

        If BalloonAnchor = AnchorStyle.Top Then
            If offset < (rc.Width / 2) Then
                ' The tip on the bottom edge points down, using the same left or right half rule
                ' as the top tip.
                AddPoints(path, rc.Left + offset + BalloonTipSize, rc.Bottom + elip, rc.Left + offset, rc.Bottom + BalloonTipSize + elip, rc.Left + offset, rc.Bottom + elip)
            Else
                AddPoints(path, rc.Left + offset, rc.Bottom + elip, rc.Left + offset, rc.Bottom + BalloonTipSize + elip, rc.Left + offset - BalloonTipSize, rc.Bottom + elip)
            End If
        End If

        path.AddArc(rc.Left, rc.Bottom, elip, elip, 90, 90)

        If BalloonAnchor = AnchorStyle.Right Then
            ' The tip on the left edge points to x = rc.Left - tip size. With Right anchoring,
            ' rc.Left equals the tip size, so it reaches x 0.
            AddPoints(path, rc.Left, rc.Top + offset + BalloonTipSize, rc.Left - BalloonTipSize, rc.Top + offset, rc.Left, rc.Top + offset)
        End If

        path.CloseFigure()

        Return path
    End Function

    ''' <summary>
    ''' Coordinates are read as consecutive x,y pairs, and a line joins each point to the next, so
    ''' six values give three points and two lines. An odd count throws.
    ''' </summary>
    Private Sub AddPoints(ByVal path As GraphicsPath, ByVal ParamArray pt() As Integer)
        If pt.Length Mod 2 = 1 Then
            Throw New ArgumentException("Number of coordinates must be even and not lesser than 4")
        End If

        For i As Integer = 0 To pt.Length - 4 Step 2
            path.AddLine(pt(i), pt(i + 1), pt(i + 2), pt(i + 3))
        Next i
    End Sub

    Public Sub Reset()
        ' The cached path is discarded so GetPath rebuilds it at the current size.
        If m_Path IsNot Nothing Then m_Path.Dispose()
        m_Path = Nothing

        If m_Tooltip.Style = TooltipStyle.Rectangle Then
            ' A rectangle needs no clipping region, so the window keeps its full rectangular
            ' shape.
            Me.Region = Nothing
        Else
            Me.Region = RegionFromPath(Me.GetPath())
        End If
    End Sub

    ''' <summary>
    ''' AutoSize resizes the form as panels are added, and each resize reshapes the window here.
    ''' </summary>
    Protected Overrides Sub OnSizeChanged(ByVal e As EventArgs)
        MyBase.OnSizeChanged(e)
        Me.Reset()
    End Sub

    ''' <summary>
    ''' The region unites the fill area with the widened border stroke, so clipping does not cut the
    ''' drawn border pixels.
    ''' </summary>
    Private Function RegionFromPath(ByVal path As GraphicsPath) As Region
        Dim p As GraphicsPath = CType(path.Clone, GraphicsPath)
        p.Widen(m_BorderPen)

        Dim r As New Region(p)
        p.Dispose()
        r.Union(path)

        Return r
    End Function

    ''' <summary>
    ''' Each channel is clamped into 0 to 255 before the color is built.
    ''' </summary>
    Private Function NormalizeColor(ByVal r As Short, ByVal g As Short, ByVal b As Short) As Color
        Return Color.FromArgb(Math.Min(255, Math.Max(0, CInt(r))),
                    Math.Min(255, Math.Max(0, CInt(g))),
                    Math.Min(255, Math.Max(0, CInt(b))))
    End Function

    ''' <summary>
    ''' Mid-brightness colors darken by 20. Colors below 0.3 brightness lighten by 20. Colors above
    ''' 0.6 darken by 20 plus brightness times 30, so white (brightness 1) drops by 50 to 205.
    ''' </summary>
    Private Function GetGradientColor(ByVal color As Color) As Color
        Dim val As Single = -20

        If color.GetBrightness() < 0.3 Then
            val = -val
        ElseIf color.GetBrightness() > 0.6 Then
            val -= (color.GetBrightness() * 30)
        End If

        Return NormalizeColor(CShort(color.R + val), CShort(color.G + val), CShort(color.B + val))
    End Function

    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
        MyBase.OnPaintBackground(e)

        Dim ClientSize As Rectangle
        Dim ver As Version = Environment.OSVersion.Version

        ' The gradient is drawn only when enabled and on OS version 5.1 or later; otherwise only
        ' the base background shows.
        If m_Tooltip.UseGradient Then
            If ver.Major > 5 OrElse (ver.Major = 5 AndAlso ver.Minor > 0) Then
                Dim backColor As Color = m_Tooltip.BackColor
                Dim gradientColor As Color = m_Tooltip.GradientColor

                ' The vertical gradient runs from BackColor at the top to GradientColor at the
                ' bottom and fills only inside the outline.
                Using brush As New LinearGradientBrush(Me.ClientRectangle, backColor, gradientColor, LinearGradientMode.Vertical)
                    e.Graphics.FillPath(brush, Me.GetPath)
                End Using
            End If
        End If

        ' The border is stroked for every style, whether or not a gradient was drawn.
        e.Graphics.DrawPath(m_BorderPen, Me.GetPath)

        ClientSize = New Rectangle(0, 0, Me.Width - (m_Radius * 2) - 1, Me.Height - (m_Radius * 2) - 1)

        Select Case BalloonAnchor
            Case AnchorStyle.Bottom
                ClientSize.Y = BalloonTipSize
                ClientSize.Height -= BalloonTipSize
            Case AnchorStyle.Left
                ClientSize.Width -= BalloonTipSize
            Case AnchorStyle.Right
                ClientSize.X = BalloonTipSize
                ClientSize.Width -= BalloonTipSize
            Case AnchorStyle.Top
                ClientSize.Height -= BalloonTipSize
        End Select

        ' The owning tooltip paints its own background content after the frame is drawn.
        m_Tooltip.OnPaintBackground(e)
    End Sub

    ''' <summary>
    ''' Added panels stack top-down in the inner panel and enlarge the form through AutoSize.
    ''' </summary>
    Public Sub AddPanel(ByVal panel As Panel)
        m_Panel.Controls.Add(panel)
    End Sub

    Public Sub ClearControls()
        m_Panel.Controls.Clear()
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        MyBase.OnMouseLeave(e)
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        Select Case m.Msg
            ' A click would normally activate the window. Answering no-activate keeps focus on the
            ' window below, matching ShowWithoutActivation.
            Case WM_MOUSEACTIVATE
                m.Result = New IntPtr(MA_NOACTIVATE)
            Case Else
                MyBase.WndProc(m)
        End Select
    End Sub

End Class
