' A popup control that draws a grid of colour swatches, shows the hovered colour's name as a
' tooltip, and reports the clicked colour through the PopUpClick event. FillWebColors sets the
' grid size and fills m_Brushes, indexed (column, row). OnResize and OnRefresh both derive pixel
' geometry from that grid size. OnMouseMove maps the pointer to a 1-based cell stored in
' m_MouseOverColor, and OnMouseDown reads that stored cell rather than the click coordinates.
' OnDispose releases every brush and pen the control created.
Imports System.Drawing
Imports System.Windows.Forms
Namespace Tools
Friend Class ColorPicker
    Inherits Forms.Control
    Implements IPopUpControl

    ''' <summary>
    ''' Declared Private but bound to IPopUpControl.OnPopUpClick, so callers subscribe through the
    ''' interface; the argument is a Color, or Color.Empty for an unfilled cell.
    ''' </summary>
    Private Event PopUpClick(ByVal Value As Object) Implements IPopUpControl.OnPopUpClick

    ''' <summary>
    ''' Indexed (column, row); the (-1, -1) bounds create an empty two-dimensional array until
    ''' FillWebColors reallocates it.
    ''' </summary>
    Private m_Brushes(-1, -1) As SolidBrush
    Private m_RectBorderPen As Pen
    Private m_BackgroundBrush As SolidBrush

    Private m_ColCount As Integer
    Private m_RowCount As Integer
    ''' <summary>
    ''' Gap in pixels around and between swatches; m_Size is the side length of each square swatch.
    ''' </summary>
    Private m_DistBetween As Integer = 2
    Private m_Size As Integer = 14
    ''' <summary>
    ''' 1-based column (X) and row (Y) of the swatch under the pointer; 0 on either axis means the
    ''' pointer is outside every swatch.
    ''' </summary>
    Private m_MouseOverColor As Point

    Public Sub New(ByVal Container As Forms.ControlContainer)
        MyBase.New(Container)
        m_RectBorderPen = New Pen(Color.Black)
        ' Background colour comes from the current application style, looked up by key.
        m_BackgroundBrush = New SolidBrush(Application.CurrentStyle.Colors.GetColor("Onlay"))
        FillWebColors()
    End Sub

    Private Sub FillWebColors()

        m_ColCount = 12
        m_RowCount = 12

        ' ReDim takes upper bounds, so 12 columns and 12 rows give indices 0 to 11 on each axis.
        ReDim m_Brushes(m_ColCount - 1, m_RowCount - 1)

        m_Brushes(0, 0) = New SolidBrush(Color.Black)
        m_Brushes(0, 1) = New SolidBrush(Color.DimGray)
        m_Brushes(0, 2) = New SolidBrush(Color.Gray)
        m_Brushes(0, 3) = New SolidBrush(Color.DarkGray)
        m_Brushes(0, 4) = New SolidBrush(Color.Silver)
        m_Brushes(0, 5) = New SolidBrush(Color.LightGray)
        m_Brushes(0, 6) = New SolidBrush(Color.Gainsboro)
        m_Brushes(0, 7) = New SolidBrush(Color.WhiteSmoke)
        m_Brushes(0, 8) = New SolidBrush(Color.White)
        m_Brushes(0, 9) = New SolidBrush(Color.RosyBrown)
        m_Brushes(0, 10) = New SolidBrush(Color.IndianRed)
        m_Brushes(0, 11) = New SolidBrush(Color.Brown)

        m_Brushes(1, 0) = New SolidBrush(Color.Firebrick)
        m_Brushes(1, 1) = New SolidBrush(Color.LightCoral)
        m_Brushes(1, 2) = New SolidBrush(Color.Maroon)
        m_Brushes(1, 3) = New SolidBrush(Color.DarkRed)
        m_Brushes(1, 4) = New SolidBrush(Color.Red)
        m_Brushes(1, 5) = New SolidBrush(Color.Snow)
        m_Brushes(1, 6) = New SolidBrush(Color.MistyRose)
        m_Brushes(1, 7) = New SolidBrush(Color.Salmon)
        m_Brushes(1, 8) = New SolidBrush(Color.Coral)
        m_Brushes(1, 9) = New SolidBrush(Color.OrangeRed)
        m_Brushes(1, 10) = New SolidBrush(Color.LightSalmon)
        m_Brushes(1, 11) = New SolidBrush(Color.Sienna)

        m_Brushes(2, 0) = New SolidBrush(Color.SeaShell)
        m_Brushes(2, 1) = New SolidBrush(Color.Chocolate)
        m_Brushes(2, 2) = New SolidBrush(Color.SaddleBrown)
        m_Brushes(2, 3) = New SolidBrush(Color.SandyBrown)
        m_Brushes(2, 4) = New SolidBrush(Color.PeachPuff)
        m_Brushes(2, 5) = New SolidBrush(Color.Peru)
        m_Brushes(2, 6) = New SolidBrush(Color.Linen)
        m_Brushes(2, 7) = New SolidBrush(Color.Bisque)
        m_Brushes(2, 8) = New SolidBrush(Color.DarkOrange)
        m_Brushes(2, 9) = New SolidBrush(Color.BurlyWood)
        m_Brushes(2, 10) = New SolidBrush(Color.Tan)
        m_Brushes(2, 11) = New SolidBrush(Color.AntiqueWhite)

        m_Brushes(3, 0) = New SolidBrush(Color.NavajoWhite)
        m_Brushes(3, 1) = New SolidBrush(Color.BlanchedAlmond)
        m_Brushes(3, 2) = New SolidBrush(Color.PapayaWhip)
        m_Brushes(3, 3) = New SolidBrush(Color.Moccasin)
        m_Brushes(3, 4) = New SolidBrush(Color.Orange)
        m_Brushes(3, 5) = New SolidBrush(Color.Wheat)
        m_Brushes(3, 6) = New SolidBrush(Color.OldLace)
        m_Brushes(3, 7) = New SolidBrush(Color.FloralWhite)
        m_Brushes(3, 8) = New SolidBrush(Color.DarkGoldenrod)
        m_Brushes(3, 9) = New SolidBrush(Color.Goldenrod)
        m_Brushes(3, 10) = New SolidBrush(Color.Cornsilk)
        m_Brushes(3, 11) = New SolidBrush(Color.Gold)

        m_Brushes(4, 0) = New SolidBrush(Color.Khaki)
        m_Brushes(4, 1) = New SolidBrush(Color.LemonChiffon)
        m_Brushes(4, 2) = New SolidBrush(Color.PaleGoldenrod)
        m_Brushes(4, 3) = New SolidBrush(Color.DarkKhaki)
        m_Brushes(4, 4) = New SolidBrush(Color.Beige)
        m_Brushes(4, 5) = New SolidBrush(Color.LightGoldenrodYellow)
        m_Brushes(4, 6) = New SolidBrush(Color.Olive)
        m_Brushes(4, 7) = New SolidBrush(Color.Yellow)
        m_Brushes(4, 8) = New SolidBrush(Color.LightYellow)
        m_Brushes(4, 9) = New SolidBrush(Color.Ivory)
        m_Brushes(4, 10) = New SolidBrush(Color.OliveDrab)
        m_Brushes(4, 11) = New SolidBrush(Color.YellowGreen)

        m_Brushes(5, 0) = New SolidBrush(Color.DarkOliveGreen)
        m_Brushes(5, 1) = New SolidBrush(Color.GreenYellow)
        m_Brushes(5, 2) = New SolidBrush(Color.Chartreuse)
        m_Brushes(5, 3) = New SolidBrush(Color.LawnGreen)
        m_Brushes(5, 4) = New SolidBrush(Color.DarkSeaGreen)
        m_Brushes(5, 5) = New SolidBrush(Color.ForestGreen)
        m_Brushes(5, 6) = New SolidBrush(Color.LimeGreen)
        m_Brushes(5, 7) = New SolidBrush(Color.LightGreen)
        m_Brushes(5, 8) = New SolidBrush(Color.PaleGreen)
        m_Brushes(5, 9) = New SolidBrush(Color.DarkGreen)
        m_Brushes(5, 10) = New SolidBrush(Color.Green)
        m_Brushes(5, 11) = New SolidBrush(Color.Lime)

        m_Brushes(6, 0) = New SolidBrush(Color.Honeydew)
        m_Brushes(6, 1) = New SolidBrush(Color.SeaGreen)
        m_Brushes(6, 2) = New SolidBrush(Color.MediumSeaGreen)
        m_Brushes(6, 3) = New SolidBrush(Color.SpringGreen)
        m_Brushes(6, 4) = New SolidBrush(Color.MintCream)
        m_Brushes(6, 5) = New SolidBrush(Color.MediumSpringGreen)
        m_Brushes(6, 6) = New SolidBrush(Color.MediumAquamarine)
        m_Brushes(6, 7) = New SolidBrush(Color.Aquamarine)
        m_Brushes(6, 8) = New SolidBrush(Color.Turquoise)
        m_Brushes(6, 9) = New SolidBrush(Color.LightSeaGreen)
        m_Brushes(6, 10) = New SolidBrush(Color.MediumTurquoise)
        m_Brushes(6, 11) = New SolidBrush(Color.DarkSlateGray)

        m_Brushes(7, 0) = New SolidBrush(Color.PaleTurquoise)
        m_Brushes(7, 1) = New SolidBrush(Color.Teal)
        m_Brushes(7, 2) = New SolidBrush(Color.DarkCyan)
        m_Brushes(7, 3) = New SolidBrush(Color.Aqua)
        m_Brushes(7, 4) = New SolidBrush(Color.Cyan)
        m_Brushes(7, 5) = New SolidBrush(Color.LightCyan)
        m_Brushes(7, 6) = New SolidBrush(Color.Azure)
        m_Brushes(7, 7) = New SolidBrush(Color.DarkTurquoise)
        m_Brushes(7, 8) = New SolidBrush(Color.CadetBlue)
        m_Brushes(7, 9) = New SolidBrush(Color.PowderBlue)
        m_Brushes(7, 10) = New SolidBrush(Color.LightBlue)
        m_Brushes(7, 11) = New SolidBrush(Color.DeepSkyBlue)

        m_Brushes(8, 0) = New SolidBrush(Color.SkyBlue)
        m_Brushes(8, 1) = New SolidBrush(Color.LightSkyBlue)
        m_Brushes(8, 2) = New SolidBrush(Color.SteelBlue)
        m_Brushes(8, 3) = New SolidBrush(Color.AliceBlue)
        m_Brushes(8, 4) = New SolidBrush(Color.DodgerBlue)
        m_Brushes(8, 5) = New SolidBrush(Color.SlateGray)
        m_Brushes(8, 6) = New SolidBrush(Color.LightSlateGray)
        m_Brushes(8, 7) = New SolidBrush(Color.LightSteelBlue)
        m_Brushes(8, 8) = New SolidBrush(Color.CornflowerBlue)
        m_Brushes(8, 9) = New SolidBrush(Color.RoyalBlue)
        m_Brushes(8, 10) = New SolidBrush(Color.MidnightBlue)
        m_Brushes(8, 11) = New SolidBrush(Color.Lavender)

        m_Brushes(9, 0) = New SolidBrush(Color.Navy)
        m_Brushes(9, 1) = New SolidBrush(Color.DarkBlue)
        m_Brushes(9, 2) = New SolidBrush(Color.MediumBlue)
        m_Brushes(9, 3) = New SolidBrush(Color.Blue)
        m_Brushes(9, 4) = New SolidBrush(Color.GhostWhite)
        m_Brushes(9, 5) = New SolidBrush(Color.SlateBlue)
        m_Brushes(9, 6) = New SolidBrush(Color.DarkSlateBlue)
        m_Brushes(9, 7) = New SolidBrush(Color.MediumSlateBlue)
        m_Brushes(9, 8) = New SolidBrush(Color.MediumPurple)
        m_Brushes(9, 9) = New SolidBrush(Color.BlueViolet)
        m_Brushes(9, 10) = New SolidBrush(Color.Indigo)
        m_Brushes(9, 11) = New SolidBrush(Color.DarkOrchid)

        m_Brushes(10, 0) = New SolidBrush(Color.DarkViolet)
        m_Brushes(10, 1) = New SolidBrush(Color.MediumOrchid)
        m_Brushes(10, 2) = New SolidBrush(Color.Thistle)
        m_Brushes(10, 3) = New SolidBrush(Color.Plum)
        m_Brushes(10, 4) = New SolidBrush(Color.Violet)
        m_Brushes(10, 5) = New SolidBrush(Color.Purple)
        m_Brushes(10, 6) = New SolidBrush(Color.DarkMagenta)
        m_Brushes(10, 7) = New SolidBrush(Color.Magenta)
        m_Brushes(10, 8) = New SolidBrush(Color.Fuchsia)
        m_Brushes(10, 9) = New SolidBrush(Color.Orchid)
        m_Brushes(10, 10) = New SolidBrush(Color.MediumVioletRed)
        m_Brushes(10, 11) = New SolidBrush(Color.DeepPink)

        m_Brushes(11, 0) = New SolidBrush(Color.HotPink)
        m_Brushes(11, 1) = New SolidBrush(Color.LavenderBlush)
        m_Brushes(11, 2) = New SolidBrush(Color.PaleVioletRed)
        m_Brushes(11, 3) = New SolidBrush(Color.Crimson)
        m_Brushes(11, 4) = New SolidBrush(Color.Pink)
        m_Brushes(11, 5) = New SolidBrush(Color.LightPink)
        ' Cells (11, 6) to (11, 8) are never assigned and stay Nothing, so they draw as hatched
        ' placeholders and report Color.Empty when clicked. The last three cells take style
        ' colours with alpha 254, 253 and 252 instead of fully opaque values.
        m_Brushes(11, 9) = New SolidBrush(Color.FromArgb(254, Application.CurrentStyle.Colors.BaseColor))
        m_Brushes(11, 10) = New SolidBrush(Color.FromArgb(253, Application.CurrentStyle.Colors.GetColor("GroupLevel2")))
        m_Brushes(11, 11) = New SolidBrush(Color.FromArgb(252, Application.CurrentStyle.Colors.GetColor("GroupLevel3")))
    End Sub

    Private Sub FillWindowsColors()

        m_ColCount = 3
        m_RowCount = 12

        ReDim m_Brushes(m_ColCount - 1, m_RowCount - 1)

    End Sub

    ''' <summary>
    ''' The getter always returns Nothing and the setter discards its argument; the chosen colour
    ''' reaches callers only through PopUpClick.
    ''' </summary>
    Public Shadows Property Value() As Object Implements IPopUpControl.Value
        Get
            Return Nothing
        End Get
        Set(ByVal value As Object)
        End Set
    End Property

    ''' <summary>
    ''' Overrides the requested size through ByRef so the control always exactly fits the grid: 12
    ''' cells give 12 * (14 + 2) + 2 = 194 pixels on each side.
    ''' </summary>
    Protected Overrides Sub OnResize(ByRef Position As Point, ByRef Size As System.Drawing.Size)
        Size.Height = m_RowCount * (m_Size + m_DistBetween) + m_DistBetween
        Size.Width = m_ColCount * (m_Size + m_DistBetween) + m_DistBetween
    End Sub

    Protected Overrides Sub OnRefresh(ByVal Draw As Forms.Drawing)

        ' The whole control is painted with the style background first, so the gaps between
        ' swatches show that colour.
        Draw.Brush = m_BackgroundBrush
        Draw.FillRectangle(New Point(0, 0), Me.Size)

        ' The black border pen is set once here; the placeholder branch swaps it temporarily and
        ' restores it.
        Draw.Pen = m_RectBorderPen
        Dim r As Rectangle
        For i As Integer = 0 To m_RowCount - 1
            For j As Integer = 0 To m_ColCount - 1
                ' Cell j, i starts at 2 + 16 * j, 2 + 16 * i; for example, cell (1, 0) covers x 18
                ' to 32 and y 2 to 16.
                r = New Rectangle(m_DistBetween + (m_Size + m_DistBetween) * j, m_DistBetween + (m_Size + m_DistBetween) * i, m_Size, m_Size)
                If Not m_Brushes(j, i) Is Nothing Then
                    Draw.Brush = m_Brushes(j, i)
                    Draw.FillRectangle(r)
                    Draw.DrawRectangle(r)
                Else
                    ' A Nothing cell gets a WhiteSmoke fill with blue diagonal strokes. The pen is
                    ' saved so the border drawn afterwards, and every following cell, still uses
                    ' the black pen.
                    Dim oldPen As Pen = Draw.Pen
                    Draw.Brush = Brushes.WhiteSmoke
                    Draw.FillRectangle(r)
                    Draw.Pen = Pens.CornflowerBlue
                    ' Four short strokes running from lower left to upper right, kept within
                    ' offsets 3 to 12 of the 14-pixel square.
                    Draw.DrawLine(r.Left + 3, r.Top + 5, r.Left + 5, r.Top + 3)
                    Draw.DrawLine(r.Left + 3, r.Top + 8, r.Left + 8, r.Top + 3)
                    Draw.DrawLine(r.Left + 5, r.Top + 9, r.Left + 11, r.Top + 3)
                    Draw.DrawLine(r.Left + 9, r.Top + 8, r.Left + 12, r.Top + 5)
                    Draw.Pen = oldPen
                    Draw.DrawRectangle(r)
                End If
            Next
        Next

    End Sub

    Protected Overrides Sub OnMouseDown(ByVal x As Integer, ByVal y As Integer, ByVal Buttons As MouseButtons)
        ' Uses the cell recorded by the last mouse move, so a click before any movement sees (0,
        ' 0) and raises nothing. The event is raised only for the left button.
        If Buttons = MouseButtons.Left AndAlso m_MouseOverColor.X > 0 AndAlso m_MouseOverColor.Y > 0 Then
            ' m_MouseOverColor is 1-based, so 1 is subtracted to index the array.
            If Not m_Brushes(m_MouseOverColor.X - 1, m_MouseOverColor.Y - 1) Is Nothing Then
                RaiseEvent PopUpClick(m_Brushes(m_MouseOverColor.X - 1, m_MouseOverColor.Y - 1).Color)
            Else
                RaiseEvent PopUpClick(Color.Empty)
            End If
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal x As Integer, ByVal y As Integer)

        ' Int floors, so points left of or above the first swatch give 0 or less. For x = 20:
        ' Int(18 / 16) = 1, so newX = 2, which is the second column.
        Dim newX As Integer = 1 + CType(Int((x - m_DistBetween) / (m_Size + m_DistBetween)), Integer)
        Dim newY As Integer = 1 + CType(Int((y - m_DistBetween) / (m_Size + m_DistBetween)), Integer)

        ' Rejects points in the gap after a swatch and points past the last column. For x = 33:
        ' Int(31 / 16) = 1, newX = 2, and 2 * 16 = 32 < 33, so newX = 0. For x = 16: newX = 1 and
        ' 16 is not below 16, so x = 16 still hits the first column.
        If newX * (m_Size + m_DistBetween) < x OrElse newX > m_ColCount Then newX = 0
        If newY * (m_Size + m_DistBetween) < y OrElse newY > m_RowCount Then newY = 0

        ' The tooltip is updated only when the hovered cell changes, not on every pixel of
        ' movement.
        If newX <> m_MouseOverColor.X OrElse newY <> m_MouseOverColor.Y Then
            If newX <> 0 AndAlso newY <> 0 AndAlso Not m_Brushes(newX - 1, newY - 1) Is Nothing Then
                Dim strColor As String = m_Brushes(newX - 1, newY - 1).Color.ToString
                ' Color.ToString yields text of the form "Color [...]"; dropping the first 7
                ' characters and the closing bracket leaves only the inner text. For a named
                ' colour that is its name; for the alpha-adjusted style colours it is the A, R, G,
                ' B listing.
                strColor = strColor.Substring(7, strColor.Length - 8)
                Container.ToolTipTextActivate(strColor)
            Else
                Container.ToolTipTextDeActivate()
            End If
            m_MouseOverColor = New Point(newX, newY)
        End If

    End Sub

    Protected Overrides Sub OnMouseLeave()
        ' The tooltip is cleared whenever the pointer leaves; the Nothing check guards against a
        ' control with no container.
        If Not Container Is Nothing Then Container.ToolTipTextDeActivate()
    End Sub

    Protected Overrides Sub OnDispose()

        ' GetUpperBound is used instead of m_ColCount and m_RowCount, so the loop follows the
        ' array's actual shape, and unassigned cells are skipped.
        For i As Integer = 0 To m_Brushes.GetUpperBound(0)
            For j As Integer = 0 To m_Brushes.GetUpperBound(1)
                If Not m_Brushes(i, j) Is Nothing Then m_Brushes(i, j).Dispose()
            Next
        Next
        ' Leaves an empty array, so a later pass of the loops above runs zero times.
        ReDim m_Brushes(-1, -1)

        m_RectBorderPen.Dispose()
        m_RectBorderPen = Nothing
        m_BackgroundBrush.Dispose()
        m_BackgroundBrush = Nothing

        ' The base cleanup runs last, after this control's own drawing resources are released.
        MyBase.OnDispose()
    End Sub

End Class
End Namespace
