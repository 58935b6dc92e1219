' Wraps GDI+ drawing so that shapes, text, bevelled edges and images are drawn with a current pen,
' brush and font. The caller opens a session over a parent Graphics, draws, then ends it. With
' UseMemBitmap set, which is the default, each session draws into an off-screen bitmap the size of
' the target area, and Blit copies that bitmap to a Graphics after EndSession. Otherwise drawing
' goes straight to the parent Graphics, clipped and translated so callers use local coordinates. A
' base color yields two derived colors and pens for 3D edges, separators and hatching. Only the
' pens and the BackColor brush this class creates are disposed here, not objects that callers
' assign.
Imports OblaTec.BW2Browser.Controls

Namespace Forms
    ''' <summary>
    ''' Every draw and measure method uses m_Graphics, which only StartSession sets up, so
    ''' StartSession must come first. In bitmap mode, drawing must happen before EndSession, which
    ''' releases that Graphics, and Blit copies the result afterwards.
    ''' </summary>
    Public Class Drawing
        Implements IDisposable

        ''' <summary>
        ''' Off-screen target for bitmap mode; it is kept after EndSession so Blit can still copy
        ''' it, and released at the next StartSession or Dispose.
        ''' </summary>
        Dim m_Bmp As Bitmap
        ''' <summary>
        ''' Surface all drawing goes to: a Graphics on m_Bmp in bitmap mode, or the caller's
        ''' Graphics itself in direct mode.
        ''' </summary>
        Dim m_Graphics As Graphics
        ''' <summary>
        ''' Set only in direct mode; it marks m_Graphics as the caller's object so the cleanup paths
        ''' skip disposing it.
        ''' </summary>
        Dim m_ParentGraphics As Graphics
        Dim m_UseMemBitmap As Boolean = True

        Dim m_BaseColor As Color
        Dim m_BackColor As Color
        ''' <summary>
        ''' True only while m_Brush holds the SolidBrush that StartSession built from BackColor;
        ''' only such a brush is disposed by this class.
        ''' </summary>
        Dim m_IsMyBrush As Boolean = False
        Dim m_Brush As Brush
        Dim m_Pen As Pen
        Dim m_FontBrush As Brush
        Dim m_Font As Font

        ''' <summary>
        ''' Both derived colors and their pens are rebuilt by SetColors whenever the base color
        ''' changes.
        ''' </summary>
        Dim m_SunColor As Color
        Dim m_SunPen As Pen
        Dim m_ShadowColor As Color
        Dim m_ShadowPen As Pen

        ''' <summary>
        ''' Shared text layout for DrawString(Rectangle, String), exposed through StringFormat so
        ''' callers can change or reuse it.
        ''' </summary>
        Dim m_fmt As StringFormat
        ''' <summary>
        ''' Overrides Pen for DrawRoundedRectangle when set.
        ''' </summary>
        Dim m_BorderPen As Pen

        Public Sub New(ByVal BaseColor As Color)

            m_BaseColor = BaseColor

            ' LineLimit lets only whole lines show in a layout rectangle, and EllipsisCharacter
            ' cuts an overflowing line with an ellipsis.
            m_fmt = New StringFormat(StringFormatFlags.LineLimit)
            m_fmt.Trimming = StringTrimming.EllipsisCharacter
            ' Builds the sun and shadow pens at once, so edge and separator drawing work before
            ' BaseColor is ever set.
            SetColors()

        End Sub
        ''' <summary>
        ''' Prepares m_Graphics for one drawing pass over the area at Position with the given Size;
        ''' Position is used only in direct mode, since a bitmap has its own origin.
        ''' </summary>
        Public Sub StartSession(ByVal ParentGraphics As Graphics, ByVal Position As Point, ByVal Size As Size)

            ' Releases the previous session's bitmap and its Graphics, but never a Graphics that
            ' belongs to the caller.
            If m_Bmp IsNot Nothing Then
                m_Bmp.Dispose()
            End If

            If m_Graphics IsNot Nothing AndAlso m_Graphics IsNot m_ParentGraphics Then
                m_Graphics.Dispose()
            End If

            ' A Bitmap cannot have a zero or negative dimension, so an empty area becomes one
            ' pixel; for example, a 0 by 20 size gives a 1 by 20 bitmap.
            If Size.Width < 1 Then
                Size.Width = 1
            End If
            If Size.Height < 1 Then
                Size.Height = 1
            End If

            If m_UseMemBitmap Then

                ' This Bitmap constructor takes its resolution from ParentGraphics, so text
                ' measured on the bitmap matches the target device.
                m_Bmp = New Bitmap(Size.Width, Size.Height, ParentGraphics)
                m_Graphics = Graphics.FromImage(m_Bmp)
            Else
                ' Direct mode: the clip keeps drawing inside the area, and the translation makes
                ' (0,0) mean Position, so callers use the same local coordinates in both modes.
                m_Graphics = ParentGraphics
                m_ParentGraphics = ParentGraphics
                m_Graphics.SetClip(New Rectangle(Position, Size))
                m_Graphics.TranslateTransform(Position.X, Position.Y)
            End If

            ' An empty BackColor leaves whatever brush is already set.
            If Not m_BackColor.IsEmpty Then
                ' The setter first disposes any brush this class owns and clears the flag, so the
                ' flag is set again only after the assignment.
                Brush = New SolidBrush(m_BackColor)
                m_IsMyBrush = True
            End If

            m_Graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.SystemDefault

        End Sub
        ''' <summary>
        ''' Does nothing if no session has started.
        ''' </summary>
        Public Sub EndSession()
            If m_Graphics IsNot Nothing Then
                m_Graphics.Flush()

                ' Direct mode hands the caller's Graphics back with its clip and transform reset,
                ' undoing StartSession's clip and translation. Bitmap mode frees only the Graphics
                ' and keeps m_Bmp for Blit.
                If Not m_UseMemBitmap Then
                    m_Graphics.ResetClip()
                    m_Graphics.ResetTransform()
                Else
                    m_Graphics.Dispose()
                    m_Graphics = Nothing

                End If
            End If

        End Sub
        ''' <summary>
        ''' Copies the finished bitmap unscaled with its top-left at Position. It does nothing in
        ''' direct mode, where drawing already reached the target, or before any session.
        ''' </summary>
        Public Sub Blit(ByVal g As Graphics, ByVal Position As Point)
            If m_UseMemBitmap Then
                If m_Bmp IsNot Nothing Then
                    g.DrawImage(m_Bmp, Position)
                End If
            End If
        End Sub
        ''' <summary>
        ''' Disposes the old pens before replacing them. Any Pen that SetSunPen or SetShadowPen
        ''' pointed at is one of these same objects.
        ''' </summary>
        Private Sub SetColors()
            If m_SunPen IsNot Nothing Then
                m_SunPen.Dispose()
            End If
            m_SunPen = Nothing

            If m_ShadowPen IsNot Nothing Then
                m_ShadowPen.Dispose()
            End If
            m_ShadowPen = Nothing

            m_SunColor = GetSunColor(m_BaseColor)
            m_SunPen = New Pen(m_SunColor)
            m_ShadowColor = GetShadowColor(m_BaseColor)
            m_ShadowPen = New Pen(m_ShadowColor)

        End Sub

        ''' <summary>
        ''' Measures with the current font on the session Graphics, so the result depends on that
        ''' surface's resolution and text hint.
        ''' </summary>
        Public Function GetTextWidth(ByVal s As String) As Single
            Return m_Graphics.MeasureString(s, m_Font).Width
        End Function
        Public Function GetTextHeight(ByVal s As String) As Single
            Return m_Graphics.MeasureString(s, m_Font).Height
        End Function
        Public Function GetTextWidth(ByVal s As String, ByVal font As Font) As Single
            Return m_Graphics.MeasureString(s, font).Width
        End Function

        ''' <summary>
        ''' Returns how many characters of Text fit in Clip with the given format, using
        ''' MeasureString's characters-fitted output. Empty text gives 0 without measuring, and any
        ''' exception from MeasureString also gives 0.
        ''' </summary>
        Public Function GetStringCharactersFitted(ByVal Text As String, ByVal Clip As SizeF, ByVal StringFormat As StringFormat) As Integer
            Dim Characters As Integer = 0

            If Text <> "" Then
                Try
                    m_Graphics.MeasureString(Text, m_Font, Clip, StringFormat, Characters, 0)
                Catch ex As Exception
                    Characters = 0
                End Try
            End If

            Return Characters
        End Function
        ''' <summary>
        ''' Same approach as GetStringCharactersFitted, but it returns the lines-filled output and
        ''' takes the font as an argument instead of using Font.
        ''' </summary>
        Friend Function GetStringLines(ByVal Text As String, ByVal Font As Font, ByVal Clip As SizeF, ByVal StringFormat As StringFormat) As Integer
            Dim Lines As Integer = 0

            If Text <> "" Then
                Try
                    m_Graphics.MeasureString(Text, Font, Clip, StringFormat, 0, Lines)
                Catch ex As Exception
                    Lines = 0
                End Try
            End If

            Return Lines
        End Function

        ''' <summary>
        ''' Both fills use the current Brush.
        ''' </summary>
        Public Sub FillPath(ByVal p As Drawing2D.GraphicsPath)
            m_Graphics.FillPath(m_Brush, p)
        End Sub
        Public Sub FillRegion(ByVal r As Region)
            m_Graphics.FillRegion(m_Brush, r)
        End Sub

        ''' <summary>
        ''' Fits an arrow-like triangle inside rect using integer halves and quarters of its size.
        ''' For a 10 by 10 rect, HH=5, WH=5, HQ=2 and WQ=2, so Right gives the points (L+2,T),
        ''' (L+7,T+5) and (L+2,T+10). The triangle is filled only if a brush is set and outlined
        ''' only if a pen is set.
        ''' </summary>
        Public Sub FillTriangle(ByVal rect As Rectangle, ByVal dir As DrawDirection)

            Dim HH As Single = rect.Height \ 2
            Dim WH As Single = rect.Width \ 2
            Dim HQ As Single = rect.Height \ 4
            Dim WQ As Single = rect.Width \ 4

            Dim a(2) As PointF

            Select Case dir
                Case DrawDirection.Right
                    a(0) = New PointF(rect.Left + WQ, rect.Top)
                    a(1) = New PointF(rect.Left + WQ + WH, rect.Top + HH)
                    a(2) = New PointF(rect.Left + WQ, rect.Top + HH + HH)
                Case DrawDirection.Up
                    a(0) = New PointF(rect.Left, rect.Bottom - HQ)
                    a(1) = New PointF(rect.Left + WH, rect.Bottom - HQ - HH)
                    a(2) = New PointF(rect.Left + WH + WH, rect.Bottom - HQ)
                Case DrawDirection.Down
                    a(0) = New PointF(rect.Left, rect.Top + HQ)
                    a(1) = New PointF(rect.Left + WH, rect.Top + HQ + HH)
                    a(2) = New PointF(rect.Left + WH + WH, rect.Top + HQ)
                Case DrawDirection.Left
                    a(0) = New PointF(rect.Right - WQ, rect.Top)
                    a(1) = New PointF(rect.Right - WQ - WH, rect.Top + HH)
                    a(2) = New PointF(rect.Right - WQ, rect.Top + HH + HH)
                Case DrawDirection.RightUp
                    a(0) = New PointF(rect.Left, rect.Top)
                    a(1) = New PointF(rect.Left + WH + WH, rect.Top)
                    a(2) = New PointF(rect.Left + WH + HH, rect.Top + HH + HH)

            End Select
            If m_Brush IsNot Nothing Then
                m_Graphics.FillPolygon(m_Brush, a)
            End If

            If m_Pen IsNot Nothing Then
                m_Graphics.DrawPolygon(m_Pen, a)
            End If


        End Sub
        ''' <summary>
        ''' Fills a triangle spanning the whole rect, pointing in Direction. The path type bytes are
        ''' 0 for the start point and 1 for each line point. HH and WH come from "/" converted to
        ''' Integer, which rounds half to even, so a height of 5 gives HH=2 and a height of 7 gives
        ''' HH=4.
        ''' </summary>
        Public Sub DrawFullTriangle(ByVal Rect As Rectangle, ByVal Direction As DrawDirection)
            Dim Path As Drawing2D.GraphicsPath
            Dim HH As Integer = Rect.Height / 2
            Dim WH As Integer = Rect.Width / 2

            Select Case Direction
                Case DrawDirection.Right
                    Path = New Drawing2D.GraphicsPath( _
                        New Point() {New Point(Rect.Left, Rect.Top), New Point(Rect.Right, Rect.Top + HH), New Point(Rect.Left, Rect.Bottom)}, _
                        New Byte() {0, 1, 1})
                Case DrawDirection.Up
                    ' Up starts one pixel left of the rect and puts its apex one pixel above it.
                    Path = New Drawing2D.GraphicsPath(
                    New Point() {New Point(Rect.Left - 1, Rect.Bottom), New Point(Rect.Left + WH, Rect.Top - 1), New Point(Rect.Right, Rect.Bottom)},
                    New Byte() {0, 1, 1})
                Case DrawDirection.Down
                    Path = New Drawing2D.GraphicsPath(
                        New Point() {New Point(Rect.Left, Rect.Top), New Point(Rect.Left + WH, Rect.Bottom), New Point(Rect.Right, Rect.Top)},
                        New Byte() {0, 1, 1})
                Case DrawDirection.Left
                    Path = New Drawing2D.GraphicsPath(
                        New Point() {New Point(Rect.Right, Rect.Top), New Point(Rect.Left, Rect.Top + HH), New Point(Rect.Right, Rect.Bottom)},
                        New Byte() {0, 1, 1})
            End Select
            m_Graphics.FillPath(m_Brush, Path)
            Path.Dispose()

        End Sub
        ''' <summary>
        ''' Same geometry as DrawFullTriangle, but outlines the path with the current Pen instead of
        ''' filling it.
        ''' </summary>
        Public Sub DrawTriangle(ByVal Rect As Rectangle, ByVal Direction As DrawDirection)
            Dim Path As Drawing2D.GraphicsPath
            Dim HH As Integer = Rect.Height / 2
            Dim WH As Integer = Rect.Width / 2

            Select Case Direction
                Case DrawDirection.Right
                    Path = New Drawing2D.GraphicsPath( _
                        New Point() {New Point(Rect.Left, Rect.Top), New Point(Rect.Right, Rect.Top + HH), New Point(Rect.Left, Rect.Bottom)}, _
                        New Byte() {0, 1, 1})
                Case DrawDirection.Up
                    Path = New Drawing2D.GraphicsPath(
                    New Point() {New Point(Rect.Left - 1, Rect.Bottom), New Point(Rect.Left + WH, Rect.Top - 1), New Point(Rect.Right, Rect.Bottom)},
                    New Byte() {0, 1, 1})
                Case DrawDirection.Down
                    Path = New Drawing2D.GraphicsPath(
                        New Point() {New Point(Rect.Left, Rect.Top), New Point(Rect.Left + WH, Rect.Bottom), New Point(Rect.Right, Rect.Top)},
                        New Byte() {0, 1, 1})
                Case DrawDirection.Left
                    Path = New Drawing2D.GraphicsPath(
                        New Point() {New Point(Rect.Right, Rect.Top), New Point(Rect.Left, Rect.Top + HH), New Point(Rect.Right, Rect.Bottom)},
                        New Byte() {0, 1, 1})
            End Select
            m_Graphics.DrawPath(m_Pen, Path)
            Path.Dispose()

        End Sub
        ''' <summary>
        ''' Draws unclipped text at the point with the current font and FontBrush, without m_fmt.
        ''' </summary>
        Public Sub DrawString(ByVal x As Integer, ByVal y As Integer, ByVal s As String)
            m_Graphics.DrawString(s, m_Font, m_FontBrush, x, y)
        End Sub
        Public Sub DrawString(ByVal Position As Point, ByVal s As String)
            m_Graphics.DrawString(s, m_Font, m_FontBrush, Position.X, Position.Y)
        End Sub
        ''' <summary>
        ''' Turns ClipRect's right and bottom edges into a layout size measured from Position. For
        ''' ClipRect (0,0,100,20) and Position (30,5), the text is laid out in (30,5,70,15).
        ''' </summary>
        Public Sub DrawString(ByVal Position As Point, ByVal s As String, ByVal ClipRect As Rectangle)
            Dim w As Integer 'Width
            Dim h As Integer 'Height
            w = (ClipRect.Right - Position.X)
            h = (ClipRect.Bottom - Position.Y)
            DrawString(New Rectangle(Position.X, Position.Y, w, h), s)

        End Sub
        ''' <summary>
        ''' Lays out text in Rect with m_fmt. A zero width or height becomes -1 before layout. A
        ''' positive height is raised to at least one font height, because LineLimit would otherwise
        ''' show no line at all: a height of 10 with a 15-pixel font becomes 15. A negative width or
        ''' height passes through unchanged.
        ''' </summary>
        Public Sub DrawString(ByVal Rect As Rectangle, ByVal s As String)
            Dim h As Integer = Rect.Height
            Dim w As Integer = Rect.Width

            If w = 0 Then
                w = -1
            End If
            If h = 0 Then
                h = -1
            ElseIf h > 0 Then
                h = Math.Max(Rect.Height, m_Font.Height)
            End If


            Dim rectf As New RectangleF(Rect.Left, Rect.Top, w, h)

            m_Graphics.DrawString(s, m_Font, m_FontBrush, rectf, m_fmt)

        End Sub
        Public ReadOnly Property StringFormat() As StringFormat
            Get
                Return m_fmt
            End Get
        End Property
        ''' <summary>
        ''' Lines and outline rectangles use the current Pen.
        ''' </summary>
        Public Sub DrawLine(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer)
            m_Graphics.DrawLine(m_Pen, x1, y1, x2, y2)
        End Sub
        Public Sub DrawLine(ByVal Point1 As Point, ByVal Point2 As Point)
            DrawLine(Point1.X, Point1.Y, Point2.X, Point2.Y)
        End Sub
        ''' <summary>
        ''' Every FillRectangle overload uses the current Brush.
        ''' </summary>
        Public Sub FillRectangle(ByVal Position As Point, ByVal Size As Size)
            m_Graphics.FillRectangle(m_Brush, Position.X, Position.Y, Size.Width, Size.Height)

        End Sub
        Public Sub FillRectangle(ByVal Left As Integer, ByVal Top As Integer, ByVal Width As Integer, ByVal Height As Integer)
            m_Graphics.FillRectangle(m_Brush, Left, Top, Width, Height)
        End Sub
        Public Sub FillRectangle(ByVal Left As Integer, ByVal Top As Integer, ByVal Size As Size)
            m_Graphics.FillRectangle(m_Brush, Left, Top, Size.Width, Size.Height)
        End Sub
        Public Sub FillRectangle(ByVal Rect As Rectangle)
            m_Graphics.FillRectangle(m_Brush, Rect)
        End Sub

        ''' <summary>
        ''' Fills a rounded rectangle as a cross of two rectangles plus four circles of diameter
        ''' 2*radius in the corners. For rec (0,0,20,10) with radius 3, the rectangles are
        ''' (0,3,20,4) and (3,0,14,10), and the circles sit at x 0 and 13 and at y 0 and 3. The
        ''' right and bottom circles are placed one pixel further in because of the extra -1.
        ''' </summary>
        Public Sub FillRoundedRectangle(ByVal rec As Rectangle, ByVal radius As Integer)
            Dim x As Integer = rec.X
            Dim y As Integer = rec.Y
            Dim diameter1 As Integer = radius * 2
            Dim rectangle1 As Rectangle = New Rectangle(x, y + radius, rec.Width, rec.Height - diameter1)
            Dim rectangle2 As Rectangle = New Rectangle(x + radius, y, rec.Width - diameter1, rec.Height)

            FillRectangle(rectangle1)
            FillRectangle(rectangle2)

            FillEllipse(x, y, diameter1, diameter1)
            FillEllipse(x + rec.Width - (diameter1 + 1), y, diameter1, diameter1)
            FillEllipse(x, y + rec.Height - (diameter1 + 1), diameter1, diameter1)
            FillEllipse(x + rec.Width - (diameter1 + 1), y + rec.Height - (diameter1 + 1), diameter1, diameter1)

        End Sub

        ''' <summary>
        ''' Outlines a rounded rectangle from four edge lines and four 90-degree arcs, using
        ''' BorderPen if set and Pen otherwise. The shift doubles radius. Angles run clockwise from
        ''' the positive x axis, so 270 to 360 is the top-right corner. The right and bottom edges
        ''' use Width-1 and Height-1 so the outline stays inside rec.
        ''' </summary>
        Public Sub DrawRoundedRectangle(ByVal rec As Rectangle, ByVal radius As Integer)
            Dim diameter1 As Integer = radius << 1

            m_Graphics.DrawLine(If(m_BorderPen, Pen), rec.X + radius, rec.Y, rec.X + rec.Width - radius, rec.Y)
            'draw Top right corner
            m_Graphics.DrawArc(If(m_BorderPen, Pen), rec.X + rec.Width - diameter1 - 1, rec.Y, diameter1, diameter1, 270, 90)
            'draw right edge
            m_Graphics.DrawLine(If(m_BorderPen, Pen), rec.X + rec.Width - 1, rec.Y + radius, rec.X + rec.Width - 1, rec.Y + rec.Height - radius)
            'draw bottom right corner
            m_Graphics.DrawArc(If(m_BorderPen, Pen), rec.X + rec.Width - diameter1 - 1, rec.Y + rec.Height - diameter1 - 1, diameter1, diameter1, 0, 90)
            'draw bottom edge
            m_Graphics.DrawLine(If(m_BorderPen, Pen), rec.X + radius, rec.Y + rec.Height - 1, rec.X + rec.Width - radius, rec.Y + rec.Height - 1)
            'draw bottom left corner
            m_Graphics.DrawArc(If(m_BorderPen, Pen), rec.X, rec.Y + rec.Height - diameter1 - 1, diameter1, diameter1, 90, 90)
            'draw left edge
            m_Graphics.DrawLine(If(m_BorderPen, Pen), rec.X, rec.Y + radius, rec.X, rec.Y + rec.Height - radius)
            'draw top left corner
            m_Graphics.DrawArc(If(m_BorderPen, Pen), rec.X, rec.Y, diameter1, diameter1, 180, 90)

        End Sub
        ''' <summary>
        ''' Fills with the current Brush and is also used by FillRoundedRectangle for its corners.
        ''' </summary>
        Public Sub FillEllipse(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer)
            m_Graphics.FillEllipse(m_Brush, x, y, width, height)
        End Sub
        Public Sub DrawRectangle(ByVal Left As Integer, ByVal Top As Integer, ByVal Width As Integer, ByVal Height As Integer)
            m_Graphics.DrawRectangle(m_Pen, Left, Top, Width, Height)
        End Sub
        Public Sub DrawRectangle(ByVal Left As Integer, ByVal Top As Integer, ByVal Size As Size)
            m_Graphics.DrawRectangle(m_Pen, New Rectangle(Left, Top, Size.Width, Size.Height))
        End Sub
        Public Sub DrawRectangle(ByVal Rect As Rectangle)
            m_Graphics.DrawRectangle(m_Pen, Rect)
        End Sub
        ''' <summary>
        ''' Draws only the chosen sides, each along Rect's exact edges. The right and bottom lines
        ''' sit at Right and Bottom, one pixel outside the area DrawRectangle(Rect) would fill.
        ''' </summary>
        Public Sub DrawRectangle(ByVal Rect As Rectangle, ByVal DrawLeft As Boolean, ByVal DrawTop As Boolean, ByVal DrawRight As Boolean, ByVal DrawBottom As Boolean)
            If DrawLeft Then
                m_Graphics.DrawLine(m_Pen, Rect.Left, Rect.Top, Rect.Left, Rect.Bottom)
            End If
            If DrawTop Then
                m_Graphics.DrawLine(m_Pen, Rect.Left, Rect.Top, Rect.Right, Rect.Top)
            End If
            If DrawRight Then
                m_Graphics.DrawLine(m_Pen, Rect.Right, Rect.Top, Rect.Right, Rect.Bottom)
            End If
            If DrawBottom Then
                m_Graphics.DrawLine(m_Pen, Rect.Left, Rect.Bottom, Rect.Right, Rect.Bottom)
            End If
        End Sub

        ''' <summary>
        ''' Draws a 3D border: raised uses the sun color on the top-left and the shadow color on the
        ''' bottom-right, and Low swaps them to look sunken. A BorderSize of 0 or less draws
        ''' nothing.
        ''' </summary>
        Public Sub DrawEdge(ByVal Position As Point, ByVal Size As Size, ByVal Low As Boolean, Optional ByVal BorderSize As Integer = 1)
            Dim TopLeft As Color
            Dim BottomRight As Color

            If Not Low Then
                TopLeft = m_SunColor
                BottomRight = m_ShadowColor
            Else
                TopLeft = m_ShadowColor
                BottomRight = m_SunColor
            End If

            ' For thick borders, each side is a trapezoid reaching BorderSize inward. It is filled
            ' with a linear gradient from the edge color at the outside to BaseColor at the
            ' inside. The right and bottom gradients run one pixel further than the left and top.
            If BorderSize > 1 Then
                Dim b As Drawing2D.LinearGradientBrush
                Dim p As Drawing2D.GraphicsPath

                ' Gradient endpoints use Size/2 converted to Integer. Only the direction and
                ' length between the endpoints matter for a horizontal or vertical gradient, so
                ' the exact mid-coordinate has no visible effect.
                b = New Drawing2D.LinearGradientBrush(
                    New Point(Position.X, Position.Y + (Size.Height / 2)),
                    New Point(Position.X + BorderSize, Position.Y + (Size.Height / 2)),
                    TopLeft, m_BaseColor)
                p = New Drawing2D.GraphicsPath(
                    New Point() {New Point(Position.X, Position.Y),
                                 New Point(Position.X + BorderSize, Position.Y + BorderSize),
                                 New Point(Position.X + BorderSize, Position.Y + Size.Height - BorderSize),
                                 New Point(Position.X, Position.Y + Size.Height)},
                    New Byte() {0, 1, 1, 1})
                ' Closing the figure joins the last corner back to the first, so the four points
                ' enclose the bevel.
                p.CloseAllFigures()
                m_Graphics.FillPath(b, p)
                b.Dispose()
                p.Dispose()

                b = New Drawing2D.LinearGradientBrush(
                    New Point(Position.X + (Size.Width / 2), Position.Y),
                    New Point(Position.X + (Size.Width / 2), Position.Y + BorderSize),
                    TopLeft, m_BaseColor)
                p = New Drawing2D.GraphicsPath(
                    New Point() {New Point(Position.X, Position.Y),
                                 New Point(Position.X + BorderSize, Position.Y + BorderSize),
                                 New Point(Position.X + Size.Width - BorderSize, Position.Y + BorderSize),
                                New Point(Position.X + Size.Width, Position.Y)},
                    New Byte() {0, 1, 1, 1})
                p.CloseAllFigures()
                m_Graphics.FillPath(b, p)
                b.Dispose()
                p.Dispose()

                'https://msdn.microsoft.com/en-us/library/system.drawing.drawing2d.lineargradientbrush.lineargradientbrush.aspx

                b = New Drawing2D.LinearGradientBrush(
                    New Point(Position.X + Size.Width, Position.Y + (Size.Height / 2)),
                    New Point(Position.X + Size.Width - BorderSize - 1, Position.Y + (Size.Height / 2)),
                    BottomRight, m_BaseColor)
                p = New Drawing2D.GraphicsPath(
                    New Point() {New Point(Position.X + Size.Width, Position.Y),
                                New Point(Position.X + Size.Width - BorderSize, Position.Y + BorderSize),
                                New Point(Position.X + Size.Width - BorderSize, Position.Y + Size.Height - BorderSize),
                                New Point(Position.X + Size.Width, Position.Y + Size.Height)},
                    New Byte() {0, 1, 1, 1})
                p.CloseAllFigures()
                m_Graphics.FillPath(b, p)
                b.Dispose()
                p.Dispose()

                b = New Drawing2D.LinearGradientBrush(
                    New Point(Position.X + (Size.Width / 2), Position.Y + Size.Height),
                    New Point(Position.X + (Size.Width / 2), Position.Y + Size.Height - BorderSize - 1),
                    BottomRight, m_BaseColor)
                p = New Drawing2D.GraphicsPath(
                    New Point() {New Point(Position.X + Size.Width, Position.Y + Size.Height),
                                 New Point(Position.X, Position.Y + Size.Height),
                                 New Point(Position.X + BorderSize, Position.Y + Size.Height - BorderSize),
                                 New Point(Position.X + Size.Width - BorderSize, Position.Y + Size.Height - BorderSize)},
                    New Byte() {0, 1, 1, 1})
                p.CloseAllFigures()
                m_Graphics.FillPath(b, p)
                b.Dispose()
                p.Dispose()

            Else
                Dim p As Pen
                ' A one-pixel border is two polylines. The top-left L stops two pixels above the
                ' bottom so the bottom-right line, drawn second, owns the bottom-left pixel. The
                ' right side stops one pixel below the top, leaving the top-right pixel to the
                ' first line.
                If BorderSize = 1 Then
                    p = New Pen(TopLeft)
                    m_Graphics.DrawLines(p, New Point() {
                                         New Point(Position.X, Position.Y + Size.Height - 2),
                                         New Point(Position.X, Position.Y),
                                         New Point(Position.X + Size.Width - 1, Position.Y)})
                    p.Dispose()

                    p = New Pen(BottomRight)
                    m_Graphics.DrawLines(p, New Point() {
                                         New Point(Position.X, Position.Y + Size.Height - 1),
                                         New Point(Position.X + Size.Width - 1, Position.Y + Size.Height - 1),
                                         New Point(Position.X + Size.Width - 1, Position.Y + 1)})
                    p.Dispose()
                End If

            End If

        End Sub

        ''' <summary>
        ''' Outlines a shape made of MainRect with LowerPartRect below it, using the same sun and
        ''' shadow swap for Low. The top-left line runs down to the lower part's bottom. The
        ''' shadow-side line traces the lower part's bottom and right, then steps over to MainRect's
        ''' right edge and climbs it.
        ''' </summary>
        Friend Sub DrawEdge(ByVal MainRect As Rectangle, ByVal LowerPartRect As Rectangle, ByVal Low As Boolean)
            Dim TopLeft As Color
            Dim BottomRight As Color

            If Not Low Then
                TopLeft = m_SunColor
                BottomRight = m_ShadowColor
            Else
                TopLeft = m_ShadowColor
                BottomRight = m_SunColor
            End If

            Dim p As Pen

            p = New Pen(TopLeft)
            m_Graphics.DrawLines(p, New Point() {
                                 New Point(MainRect.X, LowerPartRect.Bottom - 2),
                                 MainRect.Location,
                                 New Point(MainRect.Right - 2, MainRect.Y)})
            p.Dispose()

            p = New Pen(BottomRight)
            m_Graphics.DrawLines(p, New Point() {
                                 New Point(LowerPartRect.X, LowerPartRect.Bottom - 1),
                                 New Point(LowerPartRect.Right - 1, LowerPartRect.Bottom - 1),
                                 New Point(LowerPartRect.Right - 1, LowerPartRect.Y - 1),
                                 New Point(MainRect.Right - 1, MainRect.Bottom - 1),
                                 New Point(MainRect.Right - 1, MainRect.Y + 1)})
            p.Dispose()


        End Sub

        ''' <summary>
        ''' Two adjacent one-pixel lines: shadow over sun by default, or sun over shadow when Out is
        ''' set.
        ''' </summary>
        Public Sub DrawSeparator(ByVal Position As Point, ByVal Width As Integer, Optional ByVal Out As Boolean = False)
            If Not Out Then
                m_Graphics.DrawLine(m_ShadowPen, Position.X, Position.Y, Position.X + Width, Position.Y)
                m_Graphics.DrawLine(m_SunPen, Position.X, Position.Y + 1, Position.X + Width, Position.Y + 1)
            Else
                m_Graphics.DrawLine(m_SunPen, Position.X, Position.Y, Position.X + Width, Position.Y)
                m_Graphics.DrawLine(m_ShadowPen, Position.X, Position.Y + 1, Position.X + Width, Position.Y + 1)
            End If
        End Sub

        ''' <summary>
        ''' Draws Lines pairs of diagonal strokes across the bottom-right corner of the area. Shadow
        ''' strokes sit 5*i pixels in from the corner and sun strokes two pixels further. With the
        ''' default of 3, the shadow strokes are at offsets 5, 10 and 15 and the sun strokes at 7,
        ''' 12 and 17.
        ''' </summary>
        Public Sub Draw3DHatch(ByVal Position As Point, ByVal Size As Size,
        Optional ByVal Lines As Integer = 3)
            Dim i As Integer
            Dim y As Integer

            For i = 1 To Lines
                y = i * 5
                m_Graphics.DrawLine(m_ShadowPen, (Position.X + Size.Width) - y, Position.Y + Size.Height, Position.X + Size.Width, (Position.Y + Size.Height) - y)
            Next
            For i = 1 To Lines
                y = (i * 5) + 2
                m_Graphics.DrawLine(m_SunPen, (Position.X + Size.Width) - y, Position.Y + Size.Height, Position.X + Size.Width, (Position.Y + Size.Height) - y)
            Next
        End Sub

        ''' <summary>
        ''' Nothing is drawn for a Nothing image; this overload draws at the image's own size.
        ''' </summary>
        Public Sub DrawPicture(ByVal Position As Point, ByVal Picture As Image)
            If Picture IsNot Nothing Then
                m_Graphics.DrawImage(Picture, Position)
            End If
        End Sub

        Public Sub DrawPicture(ByVal Position As Point, ByVal Size As Size, ByVal Picture As Image)
            If Picture IsNot Nothing Then
                m_Graphics.DrawImage(Picture, Position.X, Position.Y, Size.Width, Size.Height)
            End If
        End Sub

        ''' <summary>
        ''' Icons drawn through this overload are always scaled to 16 by 16.
        ''' </summary>
        Public Sub DrawPicture(ByVal Position As Point, ByVal Icon As Icon)

            If Icon IsNot Nothing Then
                Dim r As New Rectangle(Position.X, Position.Y, 16, 16)
                m_Graphics.DrawIcon(Icon, r)
            End If
        End Sub

        Public Sub DrawPicture(ByVal Position As Point, ByVal Size As Size, ByVal Icon As Icon)

            ' On Error Resume Next swallows any error from DrawIcon here, so a failed icon draw
            ' leaves the area unchanged instead of throwing.
            On Error Resume Next
            If Icon Is Nothing Then
                Exit Sub
            End If

            Dim r As New Rectangle(Position.X, Position.Y, Size.Width, Size.Height)
            m_Graphics.DrawIcon(Icon, r)
        End Sub

        ''' <summary>
        ''' The caller owns the assigned pen and this class never disposes it.
        ''' </summary>
        Public Property Pen() As Pen
            Get
                Return m_Pen
            End Get
            Set(ByVal value As Pen)
                m_Pen = value
            End Set
        End Property
        Public Property BorderPen() As Pen
            Get
                Return m_BorderPen
            End Get
            Set(ByVal value As Pen)
                m_BorderPen = value
            End Set
        End Property

        ''' <summary>
        ''' Points Pen at the internal sun or shadow pen object itself. SetColors disposes and
        ''' replaces that object when BaseColor changes.
        ''' </summary>
        Public Sub SetSunPen()
            m_Pen = m_SunPen
        End Sub
        Public Sub SetShadowPen()
            m_Pen = m_ShadowPen
        End Sub

        ''' <summary>
        ''' The setter disposes the previous brush only if this class created it. Brushes supplied
        ''' by callers are never disposed here and are left with m_IsMyBrush false.
        ''' </summary>
        Public Property Brush() As Brush
            Get
                Return m_Brush
            End Get
            Set(ByVal value As Brush)
                If m_IsMyBrush Then
                    If Not m_Brush Is Nothing Then
                        m_Brush.Dispose()
                        m_Brush = Nothing
                        m_IsMyBrush = False
                    End If
                End If
                m_Brush = value
            End Set
        End Property

        ''' <summary>
        ''' Turning bitmap mode off releases the bitmap and its Graphics at once. Turning it on only
        ''' takes effect at the next StartSession.
        ''' </summary>
        Public Property UseMemBitmap() As Boolean
            Get
                Return m_UseMemBitmap
            End Get
            Set(ByVal value As Boolean)
                m_UseMemBitmap = value

                If Not m_UseMemBitmap Then
                    If m_Bmp IsNot Nothing Then
                        m_Bmp.Dispose()
                    End If
                    m_Bmp = Nothing

                    If m_Graphics IsNot Nothing AndAlso m_Graphics IsNot m_ParentGraphics Then
                        m_Graphics.Dispose()
                    End If
                    m_Graphics = Nothing

                End If

            End Set
        End Property

        ''' <summary>
        ''' Used by DrawString and the text measuring methods; it is not disposed here.
        ''' </summary>
        Public Property Font() As Font
            Get
                Return m_Font
            End Get
            Set(ByVal value As Font)
                m_Font = value
            End Set
        End Property
        Public Property FontBrush() As Brush
            Get
                Return m_FontBrush

            End Get
            Set(ByVal value As Brush)
                m_FontBrush = value
            End Set
        End Property

        ''' <summary>
        ''' Read at StartSession; changing it mid-session has no effect until the next session.
        ''' </summary>
        Public Property BackColor() As Color
            Get
                Return m_BackColor
            End Get
            Set(ByVal value As Color)
                m_BackColor = value
            End Set
        End Property

        ''' <summary>
        ''' Rebuilds the sun and shadow pens only when the color actually changes, so setting the
        ''' same value keeps the existing pen objects.
        ''' </summary>
        Public Property BaseColor() As Color
            Get
                Return m_BaseColor
            End Get
            Set(ByVal value As Color)
                If Not value.Equals(m_BaseColor) Then
                    m_BaseColor = value
                    SetColors()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Derives the sun color by passing BaseColor to Darken with factor 1.2; the shadow color
        ''' uses factor 0.65 instead.
        ''' </summary>
        Public Shared Function GetSunColor(ByVal BaseColor As Color) As Color
            Return Darken(BaseColor, 1.2)
        End Function

        Public Shared Function GetShadowColor(ByVal BaseColor As Color) As Color
            Return Darken(BaseColor, 0.65)
        End Function

        ''' <summary>
        ''' Returns Nothing in bitmap mode after EndSession.
        ''' </summary>
        Public Function GetGraphics() As Graphics
            Return m_Graphics
        End Function
        Public Function GetBitmap() As Bitmap
            Return m_Bmp

        End Function

        ''' <summary>
        ''' Returns a new Graphics on the session bitmap, which the caller must dispose. It returns
        ''' Nothing in direct mode or before the first session.
        ''' </summary>
        Public Function CreateGraphics() As Graphics
            If m_UseMemBitmap Then
                If m_Bmp IsNot Nothing Then
                    Return Graphics.FromImage(m_Bmp)
                End If
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Applies to the session Graphics; in direct mode it replaces the clip that StartSession
        ''' set.
        ''' </summary>
        Public Sub SetClip(ByVal Reg As Region)
            m_Graphics.Clip = Reg
        End Sub
        Public Sub ResetClip()
            m_Graphics.ResetClip()
        End Sub


#Region " IDisposable Support "

        ''' <summary>
        ''' Releases only what this class created: the bitmap Graphics (never the caller's), the
        ''' bitmap, the sun and shadow pens, an owned brush and the string format. Font, FontBrush,
        ''' Pen, BorderPen and caller brushes are left to their owners.
        ''' </summary>
        Public Sub Dispose() Implements System.IDisposable.Dispose

            If m_Graphics IsNot Nothing AndAlso m_Graphics IsNot m_ParentGraphics Then
                m_Graphics.Dispose()
            End If
            m_Graphics = Nothing

            If m_Bmp IsNot Nothing Then
                m_Bmp.Dispose()
            End If
            m_Bmp = Nothing

            If m_SunPen IsNot Nothing Then
                m_SunPen.Dispose()
            End If
            m_SunPen = Nothing

            If m_ShadowPen IsNot Nothing Then
                m_ShadowPen.Dispose()
            End If
            m_ShadowPen = Nothing

            If m_IsMyBrush Then
                If m_Brush IsNot Nothing Then
                    m_Brush.Dispose()
                    m_Brush = Nothing
                    m_IsMyBrush = False
                End If
            End If

            m_fmt.Dispose()
            m_fmt = Nothing


        End Sub

#End Region

    End Class

End Namespace
