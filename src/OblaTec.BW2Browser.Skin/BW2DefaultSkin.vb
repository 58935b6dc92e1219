Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports OblaTec.BW2Browser.Forms
Imports BDrawing = OblaTec.BW2Browser.Forms.Drawing
Imports SkinBorderStyle = OblaTec.BW2Browser.Skin.BorderStyle
Imports ToolBarPosition = OblaTec.BW2Browser.Controls.ToolBarPosition
Imports ToolBarBorderStyle = OblaTec.BW2Browser.Controls.ToolBarBorderStyle

''' <summary>
''' The control skin BW2Skin creates when the registry names no other class. It draws the
''' controls with System.Drawing from the colours of the current style and the bitmaps in
''' My.Resources, and hands the forms a BW2FormSkin.
''' </summary>
Public Class BW2DefaultSkin
    Implements IControlSkin

    ''' <summary>
    ''' Font family used for the four skin fonts and for every font the text methods build on the
    ''' fly. DrawTextPosition also falls back to it when its caller passes an empty family name.
    ''' </summary>
    Private Const FontName As String = "Tahoma"

    ''' <summary>
    ''' This is the colour set of the style that is current when the skin object is built. The field
    ''' initializer runs before New, and nothing assigns this field again, so every drawing method
    ''' reads this same object for the life of the skin.
    ''' </summary>
    Private m_Colors As Colors = Application.CurrentInstance.CurrentStyle.Colors

    ''' <summary>
    ''' This is the regular face used by default for captions, text, measuring and tags. It is also
    ''' the base for styled variants: bold captions and italic tags are made with New Font(m_Font,
    ''' style). It is disposed in Dispose.
    ''' </summary>
    Private m_Font As Font
    ''' <summary>
    ''' Bold face used for the active tab caption, the active explorer button and dashboard title
    ''' text.
    ''' </summary>
    Private m_ActiveFont As Font
    ''' <summary>
    ''' It has the same family, size and style as m_Font but is a separate object. DrawText picks it
    ''' when the state has Focus. Because its style is Regular, it is used directly unless the
    ''' caller asks for another style.
    ''' </summary>
    Private m_FocusFont As Font
    Private m_GridCellFont As Font

    ' Colours set through SpecialControlColor, per state and container colour.
    Private m_SpecialColors As New Dictionary(Of String, Color)

    ' The skin bitmaps by name, without regard to case ("titleBarButtonCross" finds
    ' titlebarbuttoncross).
    Private m_Images As Dictionary(Of String, Bitmap)

    ''' <summary>
    ''' Set on the first Dispose call, so the fonts are released at most once, however often Dispose
    ''' is called.
    ''' </summary>
    Private disposedValue As Boolean = False

    ''' <summary>
    ''' The skin owns all four fonts and disposes them in Dispose(True). Callers that read Font,
    ''' ActiveFont, FocusFont or GridCellFont must not dispose them, and must not use them after the
    ''' skin is disposed.
    ''' </summary>
    Public Sub New()
        m_Font = New Font(FontName, 8, FontStyle.Regular)
        m_ActiveFont = New Font(FontName, 8, FontStyle.Bold)
        m_FocusFont = New Font(FontName, 8, FontStyle.Regular)
        m_GridCellFont = New Font(FontName, 8, FontStyle.Regular)
    End Sub

    ''' <summary>
    ''' Each call returns a new BW2FormSkin built around this control skin, so form painting can
    ''' reach the same colours, fonts and images.
    ''' </summary>
    Public Function CreateFormSkin() As IFormSkin Implements IControlSkin.CreateFormSkin
        Return New BW2FormSkin(Me)
    End Function

#Region "Helpers"

    ''' <summary>
    ''' Builds the image table on first use. GetResourceSet is called with createIfNotExists and
    ''' tryParents both True and loads the invariant resource set. Only entries whose value is a
    ''' Bitmap are kept, so string or other resources never appear as images. The dictionary uses
    ''' OrdinalIgnoreCase, so names that differ only in case share one slot.
    ''' </summary>
    Private Function Images() As Dictionary(Of String, Bitmap)
        If m_Images Is Nothing Then
            Dim d As New Dictionary(Of String, Bitmap)(StringComparer.OrdinalIgnoreCase)
            Dim rs As Resources.ResourceSet = My.Resources.ResourceManager.GetResourceSet(Globalization.CultureInfo.InvariantCulture, True, True)
            For Each entry As DictionaryEntry In rs
                Dim bmp As Bitmap = TryCast(entry.Value, Bitmap)
                If bmp IsNot Nothing Then
                    ' Indexer assignment, not Add, so a second resource whose name differs only in
                    ' case overwrites the first instead of throwing.
                    d(CStr(entry.Key)) = bmp
                End If
            Next
            ' The table is stored only after the loop ends, so later lookups always see the fully
            ' filled dictionary.
            m_Images = d
        End If
        Return m_Images
    End Function

    ''' <summary>
    ''' A skin bitmap first, then the portal's image cache; Nothing for a name neither holds.
    ''' </summary>
    Private Function FindImage(ByVal name As String) As Bitmap
        ' Null and empty names return early, because Dictionary.TryGetValue throws on a null key.
        If String.IsNullOrEmpty(name) Then Return Nothing
        Dim bmp As Bitmap = Nothing
        ' A skin bitmap takes precedence over a portal image of the same name and is returned at
        ' its stored size.
        If Images().TryGetValue(name, bmp) Then Return bmp
        ' Any exception thrown while reaching the portal or its image cache is swallowed and
        ' treated as not found. The caller then skips the image instead of failing the whole
        ' paint.
        Try
            Dim p As Portal = Application.CurrentInstance.Portal
            ' Each link of the chain is checked for Nothing before Exists is called. Portal images
            ' are requested at 16 px times Zoom square; Zoom is fixed at 1, so that is 16×16.
            If p IsNot Nothing AndAlso p.Images IsNot Nothing AndAlso p.Images.Exists(name) Then
                Return p.Images.GetImage(name, New Size(CInt(16 * Zoom), CInt(16 * Zoom)))
            End If
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Every public drawing method gets its Graphics through this one helper. The Graphics is not
    ''' disposed here, so it stays owned by the BDrawing object.
    ''' </summary>
    Private Shared Function Graph(ByVal draw As BDrawing) As Graphics
        Return draw.GetGraphics()
    End Function

    ''' <summary>
    ''' Zero or negative sizes and Color.Empty draw nothing. Callers rely on this to pass collapsed
    ''' rectangles or unset colours without checking first. Each fill creates its own brush and
    ''' disposes it after use.
    ''' </summary>
    Private Shared Sub Fill(ByVal g As Graphics, ByVal rect As Rectangle, ByVal c As Color)
        If rect.Width <= 0 OrElse rect.Height <= 0 OrElse c.IsEmpty Then Return
        Using b As New SolidBrush(c)
            g.FillRectangle(b, rect)
        End Using
    End Sub

    ''' <summary>
    ''' Draws the innermost ring of pixels of rect. DrawRectangle with width−1 and height−1 puts the
    ''' 1 px pen on the last column and row inside rect. Example: rect (0,0,10,5) outlines x 0..9
    ''' and y 0..4.
    ''' </summary>
    Private Shared Sub Outline(ByVal g As Graphics, ByVal rect As Rectangle, ByVal c As Color)
        If rect.Width <= 0 OrElse rect.Height <= 0 OrElse c.IsEmpty Then Return
        Using p As New Pen(c)
            g.DrawRectangle(p, rect.X, rect.Y, rect.Width - 1, rect.Height - 1)
        End Using
    End Sub

    ''' <summary>
    ''' Unlike Fill and Outline, this does not skip Color.Empty. Both end points are included in the
    ''' line.
    ''' </summary>
    Private Shared Sub Line(ByVal g As Graphics, ByVal c As Color, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer)
        Using p As New Pen(c)
            g.DrawLine(p, x1, y1, x2, y2)
        End Using
    End Sub

    ''' <summary>
    ''' The size check comes first because LinearGradientBrush throws for an empty rectangle. With
    ''' vertical, c1 is at the top and c2 at the bottom; otherwise c1 is on the left and c2 on the
    ''' right.
    ''' </summary>
    Private Shared Sub Gradient(ByVal g As Graphics, ByVal rect As Rectangle, ByVal c1 As Color, ByVal c2 As Color, ByVal vertical As Boolean)
        If rect.Width <= 0 OrElse rect.Height <= 0 Then Return
        Using b As New LinearGradientBrush(rect, c1, c2, If(vertical, LinearGradientMode.Vertical, LinearGradientMode.Horizontal))
            g.FillRectangle(b, rect)
        End Using
    End Sub

    ''' <summary>
    ''' True only when every bit of flag is set in state. A flag of 0 would always give True.
    ''' </summary>
    Private Shared Function Has(ByVal state As ControlState, ByVal flag As ControlState) As Boolean
        Return (state And flag) = flag
    End Function

    ''' <summary>
    ''' The face colour of a button-like element: pressed and checked darker, hover lighter,
    ''' disabled washed out toward grey.
    ''' </summary>
    Friend Function StateColor(ByVal baseColor As Color, ByVal state As ControlState) As Color
        ' The order of these tests sets the priority. Disabled beats pressed, pressed beats
        ' checked, and checked beats hover or focus. Example: Pressed Or Hover gets the 0.8 Darken
        ' result, not the brightened one.
        If Has(state, ControlState.Disabled) Then
            Return ColorAndStyle.Blend(baseColor, Color.LightGray, 110)
        ElseIf Has(state, ControlState.Pressed) OrElse Has(state, ControlState.Pressing) Then
            Return ColorAndStyle.Darken(baseColor, 0.8F)
        ElseIf Has(state, ControlState.Checked) Then
            Return ColorAndStyle.Darken(baseColor, 0.9F)
        ElseIf Has(state, ControlState.Hover) OrElse Has(state, ControlState.Focus) Then
            Return ColorAndStyle.Brighten(baseColor, 0.35F)
        End If
        Return baseColor
    End Function

    ''' <summary>
    ''' Only Disabled changes the text colour; every other state uses the normal skin font colour.
    ''' </summary>
    Private Function FontColor(ByVal state As ControlState) As Color
        If Has(state, ControlState.Disabled) Then Return m_Colors.SkinDisabledFontBrushColor
        Return m_Colors.SkinFontColor
    End Function

    ''' <summary>
    ''' Center maps to Center, Right to Far, and Left or any other value to Near. The same mapping
    ''' serves vertical alignment, where Left therefore means top.
    ''' </summary>
    Private Shared Function ToStringAlignment(ByVal a As TextAlignment) As StringAlignment
        Select Case a
            Case TextAlignment.Center
                Return StringAlignment.Center
            Case TextAlignment.Right
                Return StringAlignment.Far
        End Select
        Return StringAlignment.Near
    End Function

    ''' <summary>
    ''' Central text routine. LineLimit stops a partly visible last line from being drawn. NoWrap is
    ''' added unless the caller passes False, which only DrawTextPosition with a size and
    ''' DrawInfoText do. Empty text or an empty rectangle returns before any GDI object is created.
    ''' </summary>
    Private Shared Sub DrawStr(ByVal g As Graphics, ByVal text As String, ByVal font As Font, ByVal c As Color, ByVal rect As RectangleF,
            ByVal h As TextAlignment, ByVal v As TextAlignment, ByVal trimming As StringTrimming, Optional ByVal noWrap As Boolean = True)
        If String.IsNullOrEmpty(text) OrElse rect.Width <= 0 OrElse rect.Height <= 0 Then Return
        Using sf As New StringFormat(StringFormatFlags.LineLimit)
            If noWrap Then sf.FormatFlags = sf.FormatFlags Or StringFormatFlags.NoWrap
            sf.Alignment = ToStringAlignment(h)
            sf.LineAlignment = ToStringAlignment(v)
            sf.Trimming = trimming
            Using b As New SolidBrush(c)
                g.DrawString(text, font, b, rect, sf)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Left cap, stretched centre and right cap, each drawn at the height of rect.
    ''' </summary>
    Private Shared Sub DrawThreePart(ByVal g As Graphics, ByVal rect As Rectangle, ByVal l As Image, ByVal c As Image, ByVal r As Image)
        ' The left cap keeps its bitmap width but takes at most half the rectangle, and the right
        ' cap takes at most what is left. Example: width 10 with 8 px caps gives 5 and 5 and no
        ' centre; width 30 gives 8, 8 and a 14 px centre.
        If rect.Width <= 0 OrElse rect.Height <= 0 Then Return
        Dim lw As Integer = If(l Is Nothing, 0, Math.Min(l.Width, rect.Width \ 2))
        Dim rw As Integer = If(r Is Nothing, 0, Math.Min(r.Width, rect.Width - lw))
        If l IsNot Nothing Then g.DrawImage(l, New Rectangle(rect.X, rect.Y, lw, rect.Height))
        If c IsNot Nothing AndAlso rect.Width - lw - rw > 0 Then
            ' Nearest-neighbour sampling, with the source rectangle inset by half a pixel,
            ' stretches the centre bitmap without blending in pixels from outside its edges. The
            ' caller's interpolation mode is put back afterwards.
            Dim mode As InterpolationMode = g.InterpolationMode
            g.InterpolationMode = InterpolationMode.NearestNeighbor
            g.DrawImage(c, New Rectangle(rect.X + lw, rect.Y, rect.Width - lw - rw, rect.Height), New RectangleF(0.5F, 0.5F, c.Width - 1, c.Height - 1), GraphicsUnit.Pixel)
            g.InterpolationMode = mode
        End If
        ' The right cap is anchored to rect.Right, so it stays flush with the edge even when no
        ' centre is drawn.
        If r IsNot Nothing Then g.DrawImage(r, New Rectangle(rect.Right - rw, rect.Y, rw, rect.Height))
    End Sub

    ''' <summary>
    ''' Suffix of a state image: _p pressed, _c checked, _h hover, _d disabled, none for normal.
    ''' </summary>
    Private Shared Function StateSuffix(ByVal state As ControlState) As String
        ' Same priority as StateColor, except that Focus has no suffix, so a focused item uses the
        ' normal image.
        If Has(state, ControlState.Disabled) Then Return "_d"
        If Has(state, ControlState.Pressed) OrElse Has(state, ControlState.Pressing) Then Return "_p"
        If Has(state, ControlState.Checked) Then Return "_c"
        If Has(state, ControlState.Hover) Then Return "_h"
        Return ""
    End Function

    ''' <summary>
    ''' An empty or Nothing sub-style falls back to the item default. A Nothing default becomes "",
    ''' which callers test to skip the image lookups.
    ''' </summary>
    Private Shared Function EffectiveSubStyle(ByVal subStyle As String, ByVal defaultItemSubStyle As String) As String
        If String.IsNullOrEmpty(subStyle) Then Return If(defaultItemSubStyle, "")
        Return subStyle
    End Function

    ''' <summary>
    ''' The first of the names that is a skin image; Nothing when none is.
    ''' </summary>
    Private Function FirstImage(ByVal ParamArray names() As String) As Bitmap
        ' Names are tried in the order given, so callers list the most specific name (state plus
        ' sub-style) first and the general one last. Only the skin resources are searched, never
        ' the portal cache.
        For Each n As String In names
            Dim bmp As Bitmap = Nothing
            If Images().TryGetValue(n, bmp) Then Return bmp
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' For disabled images, the colour matrix is the identity except that alpha is scaled to 0.4,
    ''' so the image is drawn translucent. The overload that takes ImageAttributes needs the source
    ''' rectangle, so the whole image is given explicitly.
    ''' </summary>
    Private Sub DrawImageAt(ByVal g As Graphics, ByVal img As Image, ByVal target As Rectangle, ByVal disabled As Boolean)
        If disabled Then
            Dim cm As New ColorMatrix()
            cm.Matrix33 = 0.4F
            Using ia As New ImageAttributes()
                ia.SetColorMatrix(cm)
                g.DrawImage(img, target, 0, 0, img.Width, img.Height, GraphicsUnit.Pixel, ia)
            End Using
        Else
            g.DrawImage(img, target)
        End If
    End Sub

    ''' <summary>
    ''' Where an image of size s goes in rect for the given alignment.
    ''' </summary>
    Private Shared Function AlignIn(ByVal rect As Rectangle, ByVal s As Size, ByVal h As IconAlignment, ByVal v As IconAlignment) As Rectangle
        ' Horizontally, Left or any unlisted value keeps rect.X. Vertically, Left means top and
        ' Right means bottom. Centring uses integer division. Example: rect (10,10,40,20) with a
        ' 16×16 image, Center/Center gives (22,12). An image larger than rect gets a negative
        ' offset and overhangs it.
        Dim x As Integer = rect.X
        Dim y As Integer = rect.Y
        Select Case h
            Case IconAlignment.Center
                x = rect.X + (rect.Width - s.Width) \ 2
            Case IconAlignment.Right
                x = rect.Right - s.Width
        End Select
        Select Case v
            Case IconAlignment.Left
                y = rect.Y
            Case IconAlignment.Center
                y = rect.Y + (rect.Height - s.Height) \ 2
            Case IconAlignment.Right
                y = rect.Bottom - s.Height
        End Select
        Return New Rectangle(New Point(x, y), s)
    End Function

    ''' <summary>
    ''' A non-empty requested size wins. Otherwise skin bitmaps keep their natural size, and any
    ''' other image, such as one from the portal cache, is drawn at 16 px times Zoom. ContainsValue
    ''' scans the whole image table on each call.
    ''' </summary>
    Private Function IconSize(ByVal img As Image, ByVal iconInfo As IconInfo) As Size
        If iconInfo IsNot Nothing AndAlso Not iconInfo.RequestedSize.IsEmpty Then Return iconInfo.RequestedSize
        If Images().ContainsValue(TryCast(img, Bitmap)) Then Return img.Size
        Return New Size(CInt(16 * Zoom), CInt(16 * Zoom))
    End Function

    ''' <summary>
    ''' The key joins the numeric state and the ARGB value. Colours with equal ARGB share an entry,
    ''' while states must match exactly, so Focus and Focus Or Hover are different keys.
    ''' </summary>
    Private Function SpecialKey(ByVal state As ControlState, ByVal c As Color) As String
        Return CInt(state).ToString() & "|" & c.ToArgb().ToString()
    End Function

#End Region

#Region "Buttons, toolbars, menus"

    ''' <summary>
    ''' The face is the state-adjusted input base colour, fading from a brightened shade at the top
    ''' to the face itself at the bottom. For the border, Focus overrides both the disabled grey and
    ''' the container border colour.
    ''' </summary>
    Public Sub DrawButton(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal state As ControlState) Implements IControlSkin.DrawButton
        Dim g As Graphics = Graph(draw)
        Dim face As Color = StateColor(m_Colors.SkinInputBaseColor, state)
        Gradient(g, rect, ColorAndStyle.Brighten(face, 0.5F), face, True)
        Dim border As Color = If(Has(state, ControlState.Disabled), Color.DarkGray, m_Colors.GetColor("ContainerBorder"))
        If Has(state, ControlState.Focus) Then border = m_Colors.SkinBarFocusPenColor
        Outline(g, rect, border)
    End Sub

    ''' <summary>
    ''' Draws 2×2 dots every 4 px along the middle of the grip. Each light dot sits one pixel down
    ''' and right of its dark dot. With isHorizontal the dots run down a column at the horizontal
    ''' centre; otherwise along a row at the vertical centre. Example: rect Y 0 and height 20 gives
    ''' dots at y 2, 6, 10 and 14.
    ''' </summary>
    Public Sub DrawGrip(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal isHorizontal As Boolean, ByVal toolBarSubStyle As String, Optional ByVal rowCount As Integer = 1) Implements IControlSkin.DrawGrip
        Dim g As Graphics = Graph(draw)
        Dim dark As Color = BDrawing.GetShadowColor(draw.BaseColor)
        Dim light As Color = BDrawing.GetSunColor(draw.BaseColor)
        ' A column (or row) of 2 px dots along the grip.
        If isHorizontal Then
            Dim x As Integer = rect.X + rect.Width \ 2 - 1
            For y As Integer = rect.Y + 2 To rect.Bottom - 3 Step 4
                Fill(g, New Rectangle(x + 1, y + 1, 2, 2), light)
                Fill(g, New Rectangle(x, y, 2, 2), dark)
            Next
        Else
            Dim y As Integer = rect.Y + rect.Height \ 2 - 1
            For x As Integer = rect.X + 2 To rect.Right - 3 Step 4
                Fill(g, New Rectangle(x + 1, y + 1, 2, 2), light)
                Fill(g, New Rectangle(x, y, 2, 2), dark)
            Next
        End If
    End Sub

    ''' <summary>
    ''' A shadow line, then a light line one pixel beside it. When both X values are equal the line
    ''' is vertical and the light line goes one pixel to the right; any other line gets it one pixel
    ''' below.
    ''' </summary>
    Public Sub DrawSeparator(ByVal draw As BDrawing, ByVal startX As Integer, ByVal startY As Integer, ByVal endX As Integer, ByVal endY As Integer, ByVal subStyle As String) Implements IControlSkin.DrawSeparator
        Dim g As Graphics = Graph(draw)
        Line(g, BDrawing.GetShadowColor(draw.BaseColor), startX, startY, endX, endY)
        If startX = endX Then
            Line(g, BDrawing.GetSunColor(draw.BaseColor), startX + 1, startY, endX + 1, endY)
        Else
            Line(g, BDrawing.GetSunColor(draw.BaseColor), startX, startY + 1, endX, endY + 1)
        End If
    End Sub

    ''' <summary>
    ''' An omitted colour argument arrives as Color.Empty, which selects the drawing's base colour.
    ''' The border shade is derived from the same fill colour.
    ''' </summary>
    Public Sub DrawToolBar(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal tbp As ToolBarPosition, ByVal bs As ToolBarBorderStyle, ByVal toolBarSubStyle As String, Optional ByVal windowState As FormWindowState = FormWindowState.Normal, Optional ByVal color As Color = Nothing) Implements IControlSkin.DrawToolBar
        Dim g As Graphics = Graph(draw)
        Dim back As Color = If(color.IsEmpty, draw.BaseColor, color)
        Fill(g, rect, back)
        DrawToolBarBorder(g, rect, tbp, bs, back)
    End Sub

    ''' <summary>
    ''' The border uses a shadow of the fill colour, so it suits whatever background was painted.
    ''' Styles other than Frame and Separator draw nothing. ToolBarBorder reserves exactly the sides
    ''' drawn here (all four for Frame, one facing side for Separator, none otherwise), so the two
    ''' must change together.
    ''' </summary>
    Private Sub DrawToolBarBorder(ByVal g As Graphics, ByVal rect As Rectangle, ByVal tbp As ToolBarPosition, ByVal bs As ToolBarBorderStyle, ByVal back As Color)
        Dim shadow As Color = BDrawing.GetShadowColor(back)
        Select Case bs
            Case ToolBarBorderStyle.Frame
                Outline(g, rect, shadow)
            Case ToolBarBorderStyle.Separator
                ' The separator lies on the side that faces the form's content.
                Select Case tbp
                    Case ToolBarPosition.Top
                        Line(g, shadow, rect.X, rect.Bottom - 1, rect.Right - 1, rect.Bottom - 1)
                    Case ToolBarPosition.Bottom
                        Line(g, shadow, rect.X, rect.Y, rect.Right - 1, rect.Y)
                    Case ToolBarPosition.Left
                        Line(g, shadow, rect.Right - 1, rect.Y, rect.Right - 1, rect.Bottom - 1)
                    Case ToolBarPosition.Right
                        Line(g, shadow, rect.X, rect.Y, rect.X, rect.Bottom - 1)
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' The grid toolbar always uses the fixed grid background colour, not the drawing's base
    ''' colour.
    ''' </summary>
    Public Sub DrawGridToolBar(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal tbp As ToolBarPosition, ByVal bs As ToolBarBorderStyle, Optional ByVal windowState As FormWindowState = FormWindowState.Normal) Implements IControlSkin.DrawGridToolBar
        Dim g As Graphics = Graph(draw)
        Fill(g, rect, GridBackBrushColor)
        DrawToolBarBorder(g, rect, tbp, bs, GridBackBrushColor)
    End Sub

    ''' <summary>
    ''' White fades to the surface colour, top to bottom for top and bottom bars and left to right
    ''' for side bars. The border shade is taken from the surface colour.
    ''' </summary>
    Public Sub DrawBrowserToolBar(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal tbp As ToolBarPosition, ByVal bs As ToolBarBorderStyle, ByVal toolBarSubStyle As String, Optional ByVal windowState As FormWindowState = FormWindowState.Normal) Implements IControlSkin.DrawBrowserToolBar
        Dim g As Graphics = Graph(draw)
        Gradient(g, rect, Color.White, m_Colors.Surface, tbp = ToolBarPosition.Top OrElse tbp = ToolBarPosition.Bottom)
        DrawToolBarBorder(g, rect, tbp, bs, m_Colors.Surface)
    End Sub

    ''' <summary>
    ''' With a sub-style, the state-specific centre image is tried first, then the plain one, and
    ''' the caps are found the same way. Example: sub-style "Blue" while hovered tries
    ''' MenuItemC_h_Blue, then MenuItemC_Blue. Without a centre image, the flat-colour code below
    ''' runs even when cap images exist.
    ''' </summary>
    Public Sub DrawMenuItemBackground(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal subStyle As String, ByVal defaultItemSubStyle As String, ByVal state As ControlState) Implements IControlSkin.DrawMenuItemBackground
        Dim g As Graphics = Graph(draw)
        Dim st As String = EffectiveSubStyle(subStyle, defaultItemSubStyle)
        If st <> "" Then
            Dim sfx As String = StateSuffix(state)
            Dim c As Bitmap = FirstImage("MenuItemC" & sfx & "_" & st, "MenuItemC_" & st)
            If c IsNot Nothing Then
                DrawThreePart(g, rect, FirstImage("MenuItemL" & sfx & "_" & st, "MenuItemL_" & st), c,
                              FirstImage("MenuItemR" & sfx & "_" & st, "MenuItemR_" & st))
                Return
            End If
        End If
        ' Without sub-style images only the highlighted states get a face.
        If Has(state, ControlState.Pressed) OrElse Has(state, ControlState.Pressing) Then
            ' The focus colour is laid over what is already painted, with alpha 160 when pressed
            ' and 70 on hover. Checked uses an opaque colour instead.
            Fill(g, rect, Color.FromArgb(160, m_Colors.GetColor("MenuFocus")))
        ElseIf Has(state, ControlState.Checked) Then
            Fill(g, rect, m_Colors.SkinBarCheckedBrushColor)
        ElseIf Has(state, ControlState.Hover) Then
            Fill(g, rect, Color.FromArgb(70, m_Colors.GetColor("MenuFocus")))
        End If
    End Sub

    ''' <summary>
    ''' A drop-down button bitmap, state-specific first, is stretched over the whole rect. Without
    ''' one, the area is painted like an ordinary menu item.
    ''' </summary>
    Public Sub DrawMenuDropDownBackground(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal subStyle As String, ByVal defaultItemSubStyle As String, ByVal state As ControlState) Implements IControlSkin.DrawMenuDropDownBackground
        Dim g As Graphics = Graph(draw)
        Dim img As Bitmap = FirstImage("MenuItemDropDownButton" & StateSuffix(state), "MenuItemDropDownButton")
        If img IsNot Nothing Then
            g.DrawImage(img, rect)
        Else
            DrawMenuItemBackground(draw, rect, subStyle, defaultItemSubStyle, state)
        End If
    End Sub

    ''' <summary>
    ''' This overload also draws the divider between an item and its drop-down part, but only for
    ''' hover, pressed or checked. An item that is only Pressing gets the outline without the
    ''' divider.
    ''' </summary>
    Public Sub DrawMenuItemBorder(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal startX As Integer, ByVal startY As Integer, ByVal endX As Integer, ByVal endY As Integer, ByVal subStyle As String, ByVal defaultItemSubStyle As String, ByVal state As ControlState) Implements IControlSkin.DrawMenuItemBorder
        DrawMenuItemBorder(draw, rect, subStyle, defaultItemSubStyle, state)
        If Has(state, ControlState.Hover) OrElse Has(state, ControlState.Pressed) OrElse Has(state, ControlState.Checked) Then
            ' The divider between an item and its drop-down part.
            Line(Graph(draw), m_Colors.GetColor("ContainerBorder"), startX, startY, endX, endY)
        End If
    End Sub

    ''' <summary>
    ''' The drop-down part uses exactly the item rules, outline and divider included.
    ''' </summary>
    Public Sub DrawMenuDropDownBorder(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal startX As Integer, ByVal startY As Integer, ByVal endX As Integer, ByVal endY As Integer, ByVal subStyle As String, ByVal defaultItemSubStyle As String, ByVal state As ControlState) Implements IControlSkin.DrawMenuDropDownBorder
        DrawMenuItemBorder(draw, rect, startX, startY, endX, endY, subStyle, defaultItemSubStyle, state)
    End Sub

    ''' <summary>
    ''' HasImage also searches the portal cache, so a portal image with the tested name suppresses
    ''' the outline too. With an empty effective sub-style the tested name is "MenuItemL_".
    ''' </summary>
    Public Sub DrawMenuItemBorder(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal subStyle As String, ByVal defaultItemSubStyle As String, ByVal state As ControlState) Implements IControlSkin.DrawMenuItemBorder
        ' Sub-style images carry their own border.
        If HasImage("MenuItemL_" & EffectiveSubStyle(subStyle, defaultItemSubStyle)) Then Return
        If Has(state, ControlState.Hover) OrElse Has(state, ControlState.Pressed) OrElse Has(state, ControlState.Pressing) OrElse Has(state, ControlState.Checked) Then
            Outline(Graph(draw), rect, m_Colors.GetColor("ContainerBorder"))
        End If
    End Sub

    ''' <summary>
    ''' Lookup order is state plus sub-style, then sub-style, then state, then plain. The image is
    ''' centred at its natural size, and nothing is drawn if none of the names exists.
    ''' </summary>
    Public Sub DrawMenuItemAdditionalButton(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal suBstyle As String, ByVal defaultItemSubStyle As String, ByVal state As ControlState) Implements IControlSkin.DrawMenuItemAdditionalButton
        Dim st As String = EffectiveSubStyle(suBstyle, defaultItemSubStyle)
        Dim sfx As String = StateSuffix(state)
        Dim img As Bitmap = FirstImage("MenuItemAdditionalButton" & sfx & "_" & st, "MenuItemAdditionalButton_" & st,
                                       "MenuItemAdditionalButton" & sfx, "MenuItemAdditionalButton")
        If img IsNot Nothing Then
            Graph(draw).DrawImage(img, AlignIn(rect, img.Size, IconAlignment.Center, IconAlignment.Center))
        End If
    End Sub

    ''' <summary>
    ''' Two one-pixel lines, shadow and then white just below it, each covering width pixels
    ''' starting at startX.
    ''' </summary>
    Public Sub DrawMenuSeparator(ByVal draw As BDrawing, ByVal startX As Integer, ByVal startY As Integer, ByVal width As Integer) Implements IControlSkin.DrawMenuSeparator
        Dim g As Graphics = Graph(draw)
        Line(g, BDrawing.GetShadowColor(m_Colors.GetColor("MenuBackGround")), startX, startY, startX + width - 1, startY)
        Line(g, Color.White, startX, startY + 1, startX + width - 1, startY + 1)
    End Sub

    ''' <summary>
    ''' The icon column is 24 px times Zoom wide, but never wider than the menu itself.
    ''' </summary>
    Public Sub DrawMenuBackground(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal state As ControlState) Implements IControlSkin.DrawMenuBackground
        Dim g As Graphics = Graph(draw)
        Fill(g, rect, m_Colors.GetColor("MenuBackGround"))
        ' The icon column on the left.
        Fill(g, New Rectangle(rect.X, rect.Y, Math.Min(rect.Width, CInt(24 * Zoom)), rect.Height), m_Colors.GetColor("MenuPictureBackGround"))
    End Sub

    ''' <summary>
    ''' Only highlighted states draw anything. Pressed uses alpha 160, hover and focus use 70, and
    ''' the area is then framed with the menu focus pen.
    ''' </summary>
    Public Sub DrawMenuElement(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal state As ControlState) Implements IControlSkin.DrawMenuElement
        If Has(state, ControlState.Hover) OrElse Has(state, ControlState.Focus) OrElse Has(state, ControlState.Pressed) Then
            Dim g As Graphics = Graph(draw)
            Fill(g, rect, Color.FromArgb(If(Has(state, ControlState.Pressed), 160, 70), m_Colors.GetColor("MenuFocus")))
            Outline(g, rect, m_Colors.SkinMenuFocusPenColor)
        End If
    End Sub

    Public Sub DrawMenuBorder(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal state As ControlState) Implements IControlSkin.DrawMenuBorder
        Outline(Graph(draw), rect, BDrawing.GetShadowColor(m_Colors.GetColor("MenuBackGround")))
    End Sub

    ''' <summary>
    ''' Math.Max keeps the width and height at zero or more for rectangles smaller than 2 px.
    ''' </summary>
    Public Function GetMenuElementRectangle(ByVal rect As Rectangle) As Rectangle Implements IControlSkin.GetMenuElementRectangle
        ' Inside the 1 px menu border.
        Return New Rectangle(rect.X + 1, rect.Y + 1, Math.Max(0, rect.Width - 2), Math.Max(0, rect.Height - 2))
    End Function

    ''' <summary>
    ''' Uses the width of the sub-style button image, else the generic one, else 16, multiplied by
    ''' Zoom.
    ''' </summary>
    Public Function GetMenuItemAdditionalButtonWidth(ByVal subStyle As String, ByVal defaultItemSubStyle As String) As Integer Implements IControlSkin.GetMenuItemAdditionalButtonWidth
        Dim img As Bitmap = FirstImage("MenuItemAdditionalButton_" & EffectiveSubStyle(subStyle, defaultItemSubStyle), "MenuItemAdditionalButton")
        Return CInt(If(img Is Nothing, 16, img.Width) * Zoom)
    End Function

    ''' <summary>
    ''' The horizontal padding equals the widths of the left and right cap images, so content starts
    ''' after the caps; a missing cap gives 2 px. Top and bottom padding are zero.
    ''' </summary>
    Public Function GetMenuItemMeasurment(ByVal suBstyle As String, ByVal defaultItemSubStyle As String) As ControlMeasurement Implements IControlSkin.GetMenuItemMeasurment
        Dim st As String = EffectiveSubStyle(suBstyle, defaultItemSubStyle)
        Dim m As New ControlMeasurement
        Dim l As Bitmap = FirstImage("MenuItemL_" & st)
        Dim r As Bitmap = FirstImage("MenuItemR_" & st)
        m.Padding = New Padding(If(l Is Nothing, 2, l.Width), 0, If(r Is Nothing, 2, r.Width), 0)
        Return m
    End Function

    ''' <summary>
    ''' Two pixels more than a menu item, whatever the position or sub-style.
    ''' </summary>
    Public Function ToolBarHeight(ByVal tbp As ToolBarPosition, ByVal toolBarSubStyle As String) As Integer Implements IControlSkin.ToolBarHeight
        Return MenuItemHeight + 2
    End Function

    ''' <summary>
    ''' Reserves the same pixel sides that DrawToolBarBorder paints, so toolbar content never covers
    ''' the border line.
    ''' </summary>
    Public Function ToolBarBorder(ByVal tbp As ToolBarPosition, ByVal bs As ToolBarBorderStyle) As ControlMeasurement Implements IControlSkin.ToolBarBorder
        Dim m As New ControlMeasurement
        Select Case bs
            Case ToolBarBorderStyle.Frame
                m.Padding = New Padding(1)
            Case ToolBarBorderStyle.Separator
                Select Case tbp
                    Case ToolBarPosition.Top
                        m.Padding = New Padding(0, 0, 0, 1)
                    Case ToolBarPosition.Bottom
                        m.Padding = New Padding(0, 1, 0, 0)
                    Case ToolBarPosition.Left
                        m.Padding = New Padding(0, 0, 1, 0)
                    Case ToolBarPosition.Right
                        m.Padding = New Padding(1, 0, 0, 0)
                End Select
            Case Else
                m.Padding = New Padding(0)
        End Select
        Return m
    End Function

    ''' <summary>
    ''' Three pixels on every side, whatever the state.
    ''' </summary>
    Public Function GetButtonMeasurment() As ControlMeasurement Implements IControlSkin.GetButtonMeasurment
        Dim m As New ControlMeasurement
        m.Padding = New Padding(3)
        Return m
    End Function

#End Region

#Region "Borders, inputs, progress"

    ''' <summary>
    ''' Colour priority: RequiresCorrection red first, then the focus pen, then disabled grey, then
    ''' the normal input pen.
    ''' </summary>
    Public Sub DrawBorder(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal state As ControlState) Implements IControlSkin.DrawBorder
        Dim c As Color
        If Has(state, ControlState.RequiresCorrection) Then
            c = Color.Red
        ElseIf Has(state, ControlState.Focus) Then
            c = m_Colors.SkinBarFocusPenColor
        ElseIf Has(state, ControlState.Disabled) Then
            c = Color.DarkGray
        Else
            c = InputNormalPenColor
        End If
        Outline(Graph(draw), rect, c)
    End Sub

    ''' <summary>
    ''' BorderNone draws nothing. Border3D puts the shadow on the top and left and the light colour
    ''' on the right and bottom. Any unlisted style falls back to the state-based border of the
    ''' other overload.
    ''' </summary>
    Public Sub DrawBorder(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal state As ControlState, borderStyle As SkinBorderStyle) Implements IControlSkin.DrawBorder
        Dim g As Graphics = Graph(draw)
        Select Case borderStyle
            Case SkinBorderStyle.BorderNone
            Case SkinBorderStyle.Border3D
                Line(g, BDrawing.GetShadowColor(draw.BaseColor), rect.X, rect.Y, rect.Right - 1, rect.Y)
                Line(g, BDrawing.GetShadowColor(draw.BaseColor), rect.X, rect.Y, rect.X, rect.Bottom - 1)
                Line(g, BDrawing.GetSunColor(draw.BaseColor), rect.Right - 1, rect.Y, rect.Right - 1, rect.Bottom - 1)
                Line(g, BDrawing.GetSunColor(draw.BaseColor), rect.X, rect.Bottom - 1, rect.Right - 1, rect.Bottom - 1)
            Case SkinBorderStyle.BorderProtected
                Outline(g, rect, m_Colors.SkinBorderProtectedColor)
            Case SkinBorderStyle.BorderHeader
                Line(g, m_Colors.SkinHeaderSeparatorPenColor, rect.X, rect.Bottom - 1, rect.Right - 1, rect.Bottom - 1)
            Case SkinBorderStyle.SingleLine
                Line(g, InputNormalPenColor, rect.X, rect.Bottom - 1, rect.Right - 1, rect.Bottom - 1)
            Case Else
                DrawBorder(draw, rect, state)
        End Select
    End Sub

    ''' <summary>
    ''' percent is clamped to 0..100 before the filled width is computed, then converted with CInt.
    ''' Example: width 200 at 37.5 gives 75 px. Drawing order is background, bar, outline, then the
    ''' centred text on top.
    ''' </summary>
    Public Sub DrawProgress(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal percent As Double, ByVal text As String, ByVal state As ControlState, ByVal subStyle As String) Implements IControlSkin.DrawProgress
        Dim g As Graphics = Graph(draw)
        Fill(g, rect, m_Colors.SkinBarBrushBackColor)
        Dim p As Double = Math.Max(0, Math.Min(100, percent))
        Dim done As New Rectangle(rect.X, rect.Y, CInt(rect.Width * p / 100), rect.Height)
        Gradient(g, done, ColorAndStyle.Brighten(m_Colors.SkinBarCheckedBrushColor, 0.4F), m_Colors.SkinBarCheckedBrushColor, True)
        Outline(g, rect, InputNormalPenColor)
        DrawStr(g, text, m_Font, FontColor(state), rect, TextAlignment.Center, TextAlignment.Center, StringTrimming.EllipsisCharacter)
    End Sub

    ''' <summary>
    ''' Passes straight to DrawInputControl; without a type, the default type is used.
    ''' </summary>
    Public Sub DrawInput(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal state As ControlState, Optional ByVal type As ControlType = ControlType.Default) Implements IControlSkin.DrawInput
        DrawInputControl(draw, rect, state, type)
    End Sub

    ''' <summary>
    ''' Check boxes get their own back colour. Other inputs use SpecialControlColor for the state,
    ''' which also returns colours stored through its setter.
    ''' </summary>
    Public Sub DrawInputControl(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal state As ControlState, ByVal type As ControlType) Implements IControlSkin.DrawInputControl
        Dim g As Graphics = Graph(draw)
        Dim back As Color
        If type = ControlType.CheckBox Then
            back = m_Colors.SkinCheckBoxBackBrushColor
        Else
            back = SpecialControlColor(state, draw.BaseColor)
        End If
        Dim radius As Integer = InputControlRoundedCornerRadius
        Fill(g, rect, back)
        DrawBorder(draw, rect, state)
        ' Drop-down, browse and date fields get a button at the right edge.
        If type = ControlType.DropDown OrElse type = ControlType.Browse OrElse type = ControlType.Date Then
            Dim w As Integer = Math.Min(rect.Height, rect.Width)
            Dim btn As New Rectangle(rect.Right - w, rect.Y, w, rect.Height)
            ' The button is drawn with Focus removed from the state, so it never takes the focus
            ' border colour.
            DrawButton(draw, btn, state And Not ControlState.Focus)
            Using b As New SolidBrush(FontColor(state))
                Dim cx As Integer = btn.X + btn.Width \ 2
                Dim cy As Integer = btn.Y + btn.Height \ 2
                ' Drop-downs get an 8 px wide downward triangle centred on the button. Browse and
                ' date fields get three 2×2 dots, 3 px apart.
                If type = ControlType.DropDown Then
                    g.FillPolygon(b, New Point() {New Point(cx - 4, cy - 2), New Point(cx + 4, cy - 2), New Point(cx, cy + 2)})
                Else
                    For i As Integer = -1 To 1
                        g.FillRectangle(b, cx + i * 3 - 1, cy, 2, 2)
                    Next
                End If
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Same back colour and border as a plain input. The line is drawn only when posLineY lies
    ''' strictly inside rect, and it is inset one pixel at each end so it meets the border without
    ''' covering it.
    ''' </summary>
    Public Sub DrawInputControl(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal posLineY As Integer, ByVal state As ControlState, ByVal controlCaption As ControlCaption) Implements IControlSkin.DrawInputControl
        Dim g As Graphics = Graph(draw)
        Fill(g, rect, SpecialControlColor(state, draw.BaseColor))
        DrawBorder(draw, rect, state)
        ' The line under the caption area.
        If posLineY > rect.Y AndAlso posLineY < rect.Bottom Then
            Line(g, m_Colors.SkinHeaderSeparatorPenColor, rect.X + 1, posLineY, rect.Right - 2, posLineY)
        End If
    End Sub

    ''' <summary>
    ''' Only clipRect is filled. The colour depends on where the control sits: the container colour,
    ''' the toolbar surface colour, or else the drawing's base colour.
    ''' </summary>
    Public Sub DrawInputControlBackground(ByVal draw As BDrawing, ByVal baseRect As Rectangle, ByVal clipRect As Rectangle, ByVal offset As Point, ByVal context As ControlContext, ByVal type As ControlType) Implements IControlSkin.DrawInputControlBackground
        Dim back As Color
        Select Case context
            Case ControlContext.Container
                back = m_Colors.Container
            Case ControlContext.ToolBar
                back = m_Colors.Surface
            Case Else
                back = draw.BaseColor
        End Select
        Fill(Graph(draw), clipRect, back)
    End Sub

    Public Sub DrawLabelBackground(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal state As ControlState) Implements IControlSkin.DrawLabelBackground
        Fill(Graph(draw), rect, draw.BaseColor)
    End Sub

    ''' <summary>
    ''' Same back-colour rule as an input field, plus the state border.
    ''' </summary>
    Public Sub DrawPictureBackground(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal state As ControlState) Implements IControlSkin.DrawPictureBackground
        Fill(Graph(draw), rect, SpecialControlColor(state, draw.BaseColor))
        DrawBorder(draw, rect, state)
    End Sub

    Public Sub DrawRuntimeEditorBackground(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal state As ControlState) Implements IControlSkin.DrawRuntimeEditorBackground
        Fill(Graph(draw), rect, SpecialControlColor(state, draw.BaseColor))
    End Sub

    ''' <summary>
    ''' Pop-up pickers get their own days colour and a frame; other pickers are only filled.
    ''' </summary>
    Public Sub DrawDatePickerBackground(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal datePickerType As DatePickerType) Implements IControlSkin.DrawDatePickerBackground
        Dim g As Graphics = Graph(draw)
        If datePickerType = DatePickerType.PopUp Then
            Fill(g, rect, m_Colors.SkinBrushPopUpDaysBGColor)
            Outline(g, rect, InputNormalPenColor)
        Else
            Fill(g, rect, m_Colors.SkinBrushDaysBGColor)
        End If
    End Sub

    ''' <summary>
    ''' The inlay colour is darkened by 5% per level, with the factor floored at 0.7, and negative
    ''' levels count as 0. Example: level 3 gives 0.85 and level 10 gives 0.7. The state colour is
    ''' applied on top, and separator lines close the bottom and right edges.
    ''' </summary>
    Public Sub DrawHeaderBackground(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal state As ControlState, ByVal levelHeader As Integer, ByVal headerSubType As HeaderSubType, Optional ByVal subStyle As String = "") Implements IControlSkin.DrawHeaderBackground
        Dim g As Graphics = Graph(draw)
        ' Deeper header levels are a shade darker.
        Dim face As Color = ColorAndStyle.Darken(m_Colors.Inlay, CSng(Math.Max(0.7, 1 - 0.05 * Math.Max(0, levelHeader))))
        face = StateColor(face, state)
        Gradient(g, rect, ColorAndStyle.Brighten(face, 0.5F), face, True)
        Line(g, m_Colors.SkinHeaderSeparatorPenColor, rect.X, rect.Bottom - 1, rect.Right - 1, rect.Bottom - 1)
        Line(g, m_Colors.SkinHeaderSeparatorPenColor, rect.Right - 1, rect.Y, rect.Right - 1, rect.Bottom - 1)
    End Sub

#End Region

#Region "Text and images"

    ''' <summary>
    ''' The text is drawn first and then measured with the same m_Font, untrimmed. Empty text counts
    ''' as fitting.
    ''' </summary>
    Public Function PivotDrawText(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal text As String, ByVal alignment As TextAlignment) As Boolean Implements IControlSkin.PivotDrawText
        ' True when the whole text fits the rectangle's width.
        Dim g As Graphics = Graph(draw)
        DrawStr(g, text, m_Font, m_Colors.SkinFontColor, rect, alignment, TextAlignment.Center, StringTrimming.EllipsisCharacter)
        Return String.IsNullOrEmpty(text) OrElse g.MeasureString(text, m_Font).Width <= rect.Width
    End Function

    ''' <summary>
    ''' Starts from the caller's text style and adds bold for Required. For colour,
    ''' RequiresCorrection red beats the comment colour, and the comment colour beats the state
    ''' colour; a disabled comment keeps the disabled colour. A temporary font is built and disposed
    ''' on every call.
    ''' </summary>
    Public Sub DrawCaption(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal text As String, ByVal controlState As ControlState, ByVal captionState As CaptionState, Optional ByVal textInfo As TextRenderInfo = Nothing) Implements IControlSkin.DrawCaption
        Dim c As Color = FontColor(controlState)
        Dim style As FontStyle = If(textInfo Is Nothing, FontStyle.Regular, textInfo.TextStyle)
        ' Required captions are bold, comments are drawn in the comment colour.
        If (captionState And CaptionState.Required) = CaptionState.Required Then style = style Or FontStyle.Bold
        If (captionState And CaptionState.Comment) = CaptionState.Comment AndAlso Not Has(controlState, ControlState.Disabled) Then c = m_Colors.SkinCommentFontBrushColor
        If Has(controlState, ControlState.RequiresCorrection) Then c = Color.Red
        Dim h As TextAlignment = If(textInfo Is Nothing, TextAlignment.Left, textInfo.TextAlignmentHorizontal)
        Dim v As TextAlignment = If(textInfo Is Nothing, TextAlignment.Center, textInfo.TextAlignmentVertical)
        Dim trim As StringTrimming = If(textInfo Is Nothing, StringTrimming.EllipsisCharacter, textInfo.Ellipsis)
        Using f As New Font(m_Font, style)
            DrawStr(Graph(draw), text, f, c, rect, h, v, trim)
        End Using
    End Sub

    ''' <summary>
    ''' Focused text uses m_FocusFont. A new font is created only when the requested style differs
    ''' from the base font's style, so the common regular case draws with the shared font.
    ''' </summary>
    Public Sub DrawText(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal text As String, ByVal state As ControlState, Optional ByVal textInfo As TextRenderInfo = Nothing) Implements IControlSkin.DrawText
        Dim h As TextAlignment = If(textInfo Is Nothing, TextAlignment.Left, textInfo.TextAlignmentHorizontal)
        Dim v As TextAlignment = If(textInfo Is Nothing, TextAlignment.Center, textInfo.TextAlignmentVertical)
        Dim trim As StringTrimming = If(textInfo Is Nothing, StringTrimming.EllipsisCharacter, textInfo.Ellipsis)
        Dim style As FontStyle = If(textInfo Is Nothing, FontStyle.Regular, textInfo.TextStyle)
        Dim baseFont As Font = If(Has(state, ControlState.Focus), m_FocusFont, m_Font)
        If style = baseFont.Style Then
            DrawStr(Graph(draw), text, baseFont, FontColor(state), rect, h, v, trim)
        Else
            Using f As New Font(baseFont, style)
                DrawStr(Graph(draw), text, f, FontColor(state), rect, h, v, trim)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Draws in the fixed skin font and colour, vertically centred, with an ellipsis when the text
    ''' is too long.
    ''' </summary>
    Public Sub DrawText(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal text As String, ByVal alignment As TextAlignment) Implements IControlSkin.DrawText
        DrawStr(Graph(draw), text, m_Font, m_Colors.SkinFontColor, rect, alignment, TextAlignment.Center, StringTrimming.EllipsisCharacter)
    End Sub

    ''' <summary>
    ''' TextCutter.Points trims with an ellipsis; any other cutter trims at a character without one.
    ''' </summary>
    Public Sub DrawText(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal text As String, ByVal alignment As TextAlignment, ByVal Cutter As TextCutter) Implements IControlSkin.DrawText
        DrawStr(Graph(draw), text, m_Font, m_Colors.SkinFontColor, rect, alignment, TextAlignment.Center,
                If(Cutter = TextCutter.Points, StringTrimming.EllipsisCharacter, StringTrimming.Character))
    End Sub

    ''' <summary>
    ''' A size below 1 is raised to 1, since Font rejects sizes of zero or less.
    ''' </summary>
    Public Sub DrawTextColor(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal textColor As Color, ByVal Text As String, ByVal Alignment As TextAlignment, ByVal FontSize As Integer, Optional ByVal fontStyle As FontStyle = FontStyle.Regular) Implements IControlSkin.DrawTextColor
        Using f As New Font(FontName, Math.Max(1, FontSize), fontStyle)
            DrawStr(Graph(draw), Text, f, textColor, rect, Alignment, TextAlignment.Center, StringTrimming.EllipsisCharacter)
        End Using
    End Sub

    ''' <summary>
    ''' Without iconInfo the icon sits at the left, vertically centred. A centred icon leaves the
    ''' text its full rectangle. Icon and text are 3 px apart. Example: rect X 0 and width 100 with
    ''' a 16 px left icon gives text at X 19, width 81.
    ''' </summary>
    Public Sub DrawTextAndImage(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal state As ControlState, ByVal text As String, Optional ByVal iconName As String = Nothing, Optional ByVal textInfo As TextRenderInfo = Nothing, Optional ByVal iconInfo As IconInfo = Nothing) Implements IControlSkin.DrawTextAndImage
        Dim textRect As Rectangle = rect
        Dim img As Bitmap = FindImage(iconName)
        If img IsNot Nothing Then
            Dim s As Size = IconSize(img, iconInfo)
            Dim h As IconAlignment = If(iconInfo Is Nothing, IconAlignment.Left, iconInfo.PicAlignmentHorizontal)
            Dim v As IconAlignment = If(iconInfo Is Nothing, IconAlignment.Center, iconInfo.PicAlignmentVertical)
            Dim target As Rectangle = AlignIn(rect, s, h, v)
            DrawImageAt(Graph(draw), img, target, Has(state, ControlState.Disabled))
            ' The text takes the side the icon leaves free.
            If h = IconAlignment.Right Then
                ' A right-aligned icon leaves the text the space to its left, minus the 3 px gap.
                textRect = New Rectangle(rect.X, rect.Y, Math.Max(0, target.X - rect.X - 3), rect.Height)
            ElseIf h = IconAlignment.Left Then
                textRect = New Rectangle(target.Right + 3, rect.Y, Math.Max(0, rect.Right - target.Right - 3), rect.Height)
            End If
        End If
        DrawText(draw, textRect, text, state, textInfo)
    End Sub

    ''' <summary>
    ''' Shrinks rect by the measurement's padding, with the size clamped at zero, then lays out icon
    ''' and text inside it. Example: a 100×20 rect at 0,0 with padding 3 gives (3,3,94,14).
    ''' </summary>
    Public Sub DrawTextAndImage(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal state As ControlState, ByVal text As String, ByVal iconName As String, ByVal textInfo As TextRenderInfo, ByVal iconInfo As IconInfo, ByVal cm As ControlMeasurement) Implements IControlSkin.DrawTextAndImage
        Dim p As Padding = cm.Padding
        DrawTextAndImage(draw, New Rectangle(rect.X + p.Left, rect.Y + p.Top, Math.Max(0, rect.Width - p.Horizontal), Math.Max(0, rect.Height - p.Vertical)), state, text, iconName, textInfo, iconInfo)
    End Sub

    ''' <summary>
    ''' The caller's clip is saved, intersected with clipArea for this drawing, then restored so
    ''' later painting is not clipped. The text band is the top heightCell pixels of rect, capped at
    ''' rect's height. Vertical Left maps to Near, so the text starts at the top.
    ''' </summary>
    Public Sub DrawHolidayTextColor(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal textColor As Color, ByVal text As String, ByVal heightCell As Integer, ByVal fontSize As Integer, ByVal clipArea As Rectangle) Implements IControlSkin.DrawHolidayTextColor
        Dim g As Graphics = Graph(draw)
        Dim old As Region = g.Clip
        g.SetClip(clipArea, CombineMode.Intersect)
        ' The holiday name is written in the top band of the day cell.
        Using f As New Font(FontName, Math.Max(1, fontSize), FontStyle.Italic)
            DrawStr(g, text, f, textColor, New Rectangle(rect.X, rect.Y, rect.Width, Math.Min(rect.Height, heightCell)), TextAlignment.Left, TextAlignment.Left, StringTrimming.EllipsisCharacter)
        End Using
        g.Clip = old
    End Sub

    ''' <summary>
    ''' Forwards with the skin's font family and normal font colour.
    ''' </summary>
    Public Sub DrawTextPosition(ByVal draw As BDrawing, ByVal point As Point, ByVal size As Size, ByVal text As String, ByVal fontsize As Integer, ByVal fontStyle As FontStyle) Implements IControlSkin.DrawTextPosition
        DrawTextPosition(draw, point, size, text, FontName, fontsize, fontStyle, m_Colors.SkinFontColor)
    End Sub

    ''' <summary>
    ''' The text may wrap inside the box given by point and size, starting at its top-left corner.
    ''' </summary>
    Public Sub DrawTextPosition(ByVal draw As BDrawing, ByVal point As Point, ByVal size As Size, ByVal text As String, ByVal fontName As String, ByVal fontsize As Integer, ByVal fontStyle As FontStyle, ByVal fontColor As Color) Implements IControlSkin.DrawTextPosition
        Using f As New Font(If(String.IsNullOrEmpty(fontName), BW2DefaultSkin.FontName, fontName), Math.Max(1, fontsize), fontStyle)
            DrawStr(Graph(draw), text, f, fontColor, New Rectangle(point, size), TextAlignment.Left, TextAlignment.Left, StringTrimming.EllipsisCharacter, False)
        End Using
    End Sub

    ''' <summary>
    ''' Without a layout box the text is drawn from point with no clipping, in the caller's font or
    ''' in m_Font when that is Nothing.
    ''' </summary>
    Public Sub DrawTextPosition(ByVal draw As BDrawing, ByVal point As PointF, ByVal text As String, ByVal font As Font) Implements IControlSkin.DrawTextPosition
        If String.IsNullOrEmpty(text) Then Return
        Using b As New SolidBrush(m_Colors.SkinFontColor)
            Graph(draw).DrawString(text, If(font, m_Font), b, point)
        End Using
    End Sub

    ''' <summary>
    ''' After saving the graphics state, the origin moves to point and the drawing is rotated
    ''' clockwise by angle degrees, so the text's top-left sits on point. Restore undoes both
    ''' transforms for later drawing.
    ''' </summary>
    Public Sub DrawAxisText(ByVal draw As BDrawing, ByVal point As PointF, ByVal text As String, ByVal angle As Single) Implements IControlSkin.DrawAxisText
        If String.IsNullOrEmpty(text) Then Return
        Dim g As Graphics = Graph(draw)
        Dim st As GraphicsState = g.Save()
        g.TranslateTransform(point.X, point.Y)
        g.RotateTransform(angle)
        Using b As New SolidBrush(m_Colors.SkinFontColor)
            g.DrawString(text, m_Font, b, 0, 0)
        End Using
        g.Restore(st)
    End Sub

    ''' <summary>
    ''' Centred by default. Nothing is drawn when the name is found in neither the skin images nor
    ''' the portal cache.
    ''' </summary>
    Public Sub DrawImage(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal imageName As String, ByVal state As ControlState, ByVal iconInfo As IconInfo) Implements IControlSkin.DrawImage
        Dim img As Bitmap = FindImage(imageName)
        If img Is Nothing Then Return
        Dim h As IconAlignment = If(iconInfo Is Nothing, IconAlignment.Center, iconInfo.PicAlignmentHorizontal)
        Dim v As IconAlignment = If(iconInfo Is Nothing, IconAlignment.Center, iconInfo.PicAlignmentVertical)
        DrawImageAt(Graph(draw), img, AlignIn(rect, IconSize(img, iconInfo), h, v), Has(state, ControlState.Disabled))
    End Sub

    ''' <summary>
    ''' Drawn at the image's own size, with its top-left corner at p.
    ''' </summary>
    Public Sub DrawImage(ByVal draw As BDrawing, ByVal imageName As String, ByVal p As Point) Implements IControlSkin.DrawImage
        Dim img As Bitmap = FindImage(imageName)
        If img IsNot Nothing Then Graph(draw).DrawImage(img, New Rectangle(p, img.Size))
    End Sub

    ''' <summary>
    ''' The order matters. &lt;br&gt; variants become line breaks before the general pattern removes
    ''' every tag, and entities are decoded last, so an encoded &amp;lt; shows as text instead of
    ''' being stripped. Example: "a&lt;br/&gt;&lt;b&gt;b&lt;/b&gt; &amp;amp; c" becomes "a", a line
    ''' break, then "b &amp; c". The text is inset 3 px and may wrap.
    ''' </summary>
    Public Sub DrawInfoText(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal BW2Html As String) Implements IControlSkin.DrawInfoText
        Dim g As Graphics = Graph(draw)
        Fill(g, rect, m_Colors.SkinTextInfoBackgroundColor)
        Outline(g, rect, Color.Gray)
        ' Markup is shown as plain text: tags are left out, line breaks kept.
        Dim text As String = If(BW2Html, "")
        text = Global.System.Text.RegularExpressions.Regex.Replace(text, "<br\s*/?>", vbCrLf, Global.System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        text = Global.System.Text.RegularExpressions.Regex.Replace(text, "<[^>]*>", "")
        DrawStr(g, Global.System.Net.WebUtility.HtmlDecode(text), m_Font, m_Colors.SkinFontColor, Rectangle.Inflate(rect, -3, -3), TextAlignment.Left, TextAlignment.Left, StringTrimming.EllipsisWord, False)
    End Sub

    ''' <summary>
    ''' Same lookup as FindImage, portal cache included.
    ''' </summary>
    Public ReadOnly Property GetImage(ByVal iconName As String) As Bitmap Implements IControlSkin.GetImage
        Get
            Return FindImage(iconName)
        End Get
    End Property

    Public Function HasImage(ByVal iconName As String) As Boolean Implements IControlSkin.HasImage
        Return FindImage(iconName) IsNot Nothing
    End Function

    ''' <summary>
    ''' Looked up by name on every call; Nothing when neither the skin nor the portal has the image.
    ''' </summary>
    Public Function GetTagCrossButtonImage() As Image Implements IControlSkin.GetTagCrossButtonImage
        Return FindImage("TagCrossButton")
    End Function

    Public Function GetTagCrossHoverButtonImage() As Image Implements IControlSkin.GetTagCrossHoverButtonImage
        Return FindImage("TagCrossButton_h")
    End Function

    ''' <summary>
    ''' Measures with the skin's regular font.
    ''' </summary>
    Public Function MeasureString(ByVal g As Graphics, ByVal text As String) As SizeF Implements IControlSkin.MeasureString
        Return MeasureString(g, text, m_Font)
    End Function

    ''' <summary>
    ''' A temporary font is created only when the requested style differs from m_Font's style.
    ''' </summary>
    Public Function MeasureString(ByVal g As Graphics, ByVal text As String, ByVal textInfo As TextRenderInfo) As SizeF Implements IControlSkin.MeasureString
        If textInfo Is Nothing OrElse textInfo.TextStyle = m_Font.Style Then Return MeasureString(g, text, m_Font)
        Using f As New Font(m_Font, textInfo.TextStyle)
            Return MeasureString(g, text, f)
        End Using
    End Function

    ''' <summary>
    ''' Empty text reports zero width but a full line height, so an empty line still takes up
    ''' vertical space. A Nothing font falls back to m_Font.
    ''' </summary>
    Public Function MeasureString(ByVal g As Graphics, ByVal text As String, ByVal font As Font) As SizeF Implements IControlSkin.MeasureString
        If String.IsNullOrEmpty(text) Then Return New SizeF(0, (If(font, m_Font)).GetHeight(g))
        Return g.MeasureString(text, If(font, m_Font))
    End Function

#End Region

#Region "Containers, tabs, splitters"

    ''' <summary>
    ''' A tab is active when it is the active index or the only tab. The active face uses the
    ''' container colour; inactive faces use it darkened by 0.9. Only inactive tabs get a bottom
    ''' line, so the active tab has no line between itself and the page below.
    ''' </summary>
    Public Sub DrawTab(ByVal draw As BDrawing, ByVal tabRect As Rectangle, ByVal clientRect As Rectangle, ByVal text As String, ByVal index As Integer, ByVal activeIndex As Integer, ByVal endIndex As Integer, ByVal pagesInRowCount As Integer, ByVal rows As Integer, ByVal singleTab As Boolean, ByVal parent As Boolean, ByVal tabState As TabState, ByVal containerSize As Size, ByVal offset As Point, Optional ByVal previousPageRowSize As Integer = 0) Implements IControlSkin.DrawTab
        Dim g As Graphics = Graph(draw)
        Dim active As Boolean = index = activeIndex OrElse singleTab
        Dim face As Color = If(active, m_Colors.Container, ColorAndStyle.Darken(m_Colors.Container, 0.9F))
        Fill(g, tabRect, face)
        Dim border As Color = m_Colors.GetColor("ContainerBorder")
        Using p As New Pen(border)
            g.DrawLine(p, tabRect.X, tabRect.Bottom - 1, tabRect.X, tabRect.Y)
            g.DrawLine(p, tabRect.X, tabRect.Y, tabRect.Right - 1, tabRect.Y)
            g.DrawLine(p, tabRect.Right - 1, tabRect.Y, tabRect.Right - 1, tabRect.Bottom - 1)
            If Not active Then g.DrawLine(p, tabRect.X, tabRect.Bottom - 1, tabRect.Right - 1, tabRect.Bottom - 1)
        End Using

        Dim textRect As Rectangle = tabRect
        ' The first tab of a top-level container carries the expander.
        If index = 0 AndAlso (tabState And TabState.HideExpander) = 0 Then
            Dim expanded As Boolean = (tabState And TabState.Expanded) = TabState.Expanded
            ' The expander is 11 px times Zoom, capped at the tab height, placed 4 px from the
            ' left edge and vertically centred. The text area starts 2 px after it. Without
            ' bitmaps a triangle is drawn instead: pointing down when expanded, right when
            ' collapsed.
            Dim s As Integer = Math.Min(CInt(11 * Zoom), tabRect.Height)
            Dim er As New Rectangle(tabRect.X + 4, tabRect.Y + (tabRect.Height - s) \ 2, s, s)
            Dim img As Bitmap = FindImage(If(expanded, "ContainerExpanded", "ContainerCollapsed"))
            If img IsNot Nothing Then
                g.DrawImage(img, er)
            Else
                Using b As New SolidBrush(m_Colors.SkinContainerCaptionColor)
                    Dim cx As Integer = er.X + er.Width \ 2, cy As Integer = er.Y + er.Height \ 2
                    If expanded Then
                        g.FillPolygon(b, New Point() {New Point(er.X, cy - 2), New Point(er.Right, cy - 2), New Point(cx, cy + 3)})
                    Else
                        g.FillPolygon(b, New Point() {New Point(cx - 2, er.Y), New Point(cx - 2, er.Bottom), New Point(cx + 3, cy)})
                    End If
                End Using
            End If
            textRect = New Rectangle(er.Right + 2, tabRect.Y, Math.Max(0, tabRect.Right - er.Right - 2), tabRect.Height)
        End If

        ' The text is centred in whatever area is left; the active tab uses the bold font.
        DrawStr(g, text, If(active, m_ActiveFont, m_Font), m_Colors.SkinContainerCaptionColor, textRect, TextAlignment.Center, TextAlignment.Center, StringTrimming.EllipsisCharacter)

        ' Drop markers while a tab is dragged.
        If (tabState And TabState.DropBefore) = TabState.DropBefore Then Fill(g, New Rectangle(tabRect.X, tabRect.Y, 2, tabRect.Height), Color.Red)
        If (tabState And TabState.DropAfter) = TabState.DropAfter Then Fill(g, New Rectangle(tabRect.Right - 2, tabRect.Y, 2, tabRect.Height), Color.Red)
    End Sub

    ''' <summary>
    ''' Parent containers get a full frame. Child containers get a top line, plus a bottom line only
    ''' when they are the last child or a single tab.
    ''' </summary>
    Public Sub DrawContainerBorder(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal parent As Boolean, ByVal lastChild As Boolean, ByVal hideExpander As Boolean, ByVal singleTab As Boolean) Implements IControlSkin.DrawContainerBorder
        Dim g As Graphics = Graph(draw)
        Dim border As Color = m_Colors.GetColor("ContainerBorder")
        ' rect spans from the caption row to the box's bottom edge.
        Dim r As New Rectangle(rect.X, rect.Y, rect.Width, rect.Height - rect.Y)
        If parent Then
            Outline(g, r, border)
        Else
            Line(g, border, r.X, r.Y, r.Right - 1, r.Y)
            If lastChild OrElse singleTab Then Line(g, border, r.X, r.Bottom - 1, r.Right - 1, r.Bottom - 1)
        End If
    End Sub

    ''' <summary>
    ''' Left, right and bottom padding of 2 px times Zoom; the top has none.
    ''' </summary>
    Public Function GetContainerMeasurement() As ControlMeasurement Implements IControlSkin.GetContainerMeasurement
        Dim m As New ControlMeasurement
        m.Padding = New Padding(CInt(2 * Zoom), 0, CInt(2 * Zoom), CInt(2 * Zoom))
        Return m
    End Function

    ''' <summary>
    ''' Returns the base names of the minimize and maximize images, in that order. DrawSplitter
    ''' appends Normal, Hover or Pressed to them.
    ''' </summary>
    Private Function SplitterButtonImages(ByVal splitterDirection As SplitterDirection) As String()
        ' Horizontal splitters lie between left and right panes, vertical ones between top and
        ' bottom panes.
        If splitterDirection = SplitterDirection.Vertical Then Return New String() {"SplitterTop", "SplitterBottom"}
        Return New String() {"SplitterLeft", "SplitterRight"}
    End Function

    ''' <summary>
    ''' The minimize and maximize buttons sit side by side in the middle of the splitter,
    ''' minimize first.
    ''' </summary>
    Private Function SplitterButtonRects(ByVal rect As Rectangle, ByVal splitterDirection As SplitterDirection, ByVal hasMin As Boolean, ByVal hasMax As Boolean) As Rectangle()
        ' Each button is 24 px long along the splitter and spans its full thickness, and the shown
        ' buttons are centred as a group. An absent button stays Rectangle.Empty, which contains
        ' no point and is skipped when drawing. Example: a vertical splitter at X 0, width 100,
        ' with both buttons puts minimize at x 26..49 and maximize at 50..73.
        Dim len As Integer = 24
        Dim count As Integer = If(hasMin, 1, 0) + If(hasMax, 1, 0)
        Dim minR As Rectangle = Rectangle.Empty, maxR As Rectangle = Rectangle.Empty
        If splitterDirection = SplitterDirection.Vertical Then
            Dim x As Integer = rect.X + (rect.Width - count * len) \ 2
            If hasMin Then minR = New Rectangle(x, rect.Y, len, rect.Height) : x += len
            If hasMax Then maxR = New Rectangle(x, rect.Y, len, rect.Height)
        Else
            Dim y As Integer = rect.Y + (rect.Height - count * len) \ 2
            If hasMin Then minR = New Rectangle(rect.X, y, rect.Width, len) : y += len
            If hasMax Then maxR = New Rectangle(rect.X, y, rect.Width, len)
        End If
        Return New Rectangle() {minR, maxR}
    End Function

    ''' <summary>
    ''' The pressed colour is used only when the press is on the handle itself; pressing a button
    ''' leaves the bar in the base colour. Center splitters get no buttons. A button shows Hover or
    ''' Pressed only while sizerArea names it.
    ''' </summary>
    Public Sub DrawSplitter(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal splitterState As SplitterState, ByVal sizerArea As SplitterArea, ByVal drawMinimizeButton As Boolean, ByVal drawMaximizeButton As Boolean, ByVal splitterDirection As SplitterDirection) Implements IControlSkin.DrawSplitter
        Dim g As Graphics = Graph(draw)
        Dim pressed As Boolean = (splitterState And SplitterState.Pressed) = SplitterState.Pressed
        Fill(g, rect, If(pressed AndAlso sizerArea = SplitterArea.SplitterHandle, SplitterPressedColor, draw.BaseColor))
        If splitterDirection = SplitterDirection.Center Then Return
        Dim names() As String = SplitterButtonImages(splitterDirection)
        Dim rects() As Rectangle = SplitterButtonRects(rect, splitterDirection, drawMinimizeButton, drawMaximizeButton)
        For i As Integer = 0 To 1
            ' An empty rectangle marks a button that is not shown.
            If rects(i).IsEmpty Then Continue For
            Dim area As SplitterArea = If(i = 0, SplitterArea.Minimize, SplitterArea.Maximize)
            Dim suffix As String = "Normal"
            If sizerArea = area Then suffix = If(pressed, "Pressed", "Hover")
            Dim img As Bitmap = FindImage(names(i) & suffix)
            If img IsNot Nothing Then g.DrawImage(img, rects(i))
        Next
    End Sub

    ''' <summary>
    ''' Hit test that follows the same layout as DrawSplitter. Points outside rect are OutSplitter,
    ''' then the minimize box is tested, then the maximize box, and anything else inside rect is the
    ''' handle.
    ''' </summary>
    Public Function GetSplitterArea(ByVal rect As Rectangle, ByVal x As Integer, ByVal y As Integer, ByVal state As SplitterState, ByVal isMimimizeButton As Boolean, ByVal isMaxmimizeButton As Boolean, ByVal splitterDirection As SplitterDirection) As SplitterArea Implements IControlSkin.GetSplitterArea
        If Not rect.Contains(x, y) Then Return SplitterArea.OutSplitter
        Dim rects() As Rectangle = SplitterButtonRects(rect, splitterDirection, isMimimizeButton, isMaxmimizeButton)
        If rects(0).Contains(x, y) Then Return SplitterArea.Minimize
        If rects(1).Contains(x, y) Then Return SplitterArea.Maximize
        Return SplitterArea.SplitterHandle
    End Function

    ''' <summary>
    ''' Only the clip area is painted, in the container colour.
    ''' </summary>
    Public Sub DrawPageBackground(ByVal draw As BDrawing, ByVal baseRect As Rectangle, ByVal clipRect As Rectangle, ByVal offset As Point) Implements IControlSkin.DrawPageBackground
        Fill(Graph(draw), clipRect, m_Colors.Container)
    End Sub

    Public Sub DrawFormBackground(ByVal draw As BDrawing, ByVal baseRect As Rectangle, ByVal clipRect As Rectangle, ByVal offset As Point) Implements IControlSkin.DrawFormBackground
        Fill(Graph(draw), clipRect, draw.BaseColor)
    End Sub

    ''' <summary>
    ''' baseRect is in form coordinates and offset moves it into the clip's, so barTop is where the
    ''' status bar starts on this paint pass. Example: base bottom 600, bar height 22 and offset.Y 0
    ''' put the line at y 578. The line is skipped when the bar begins below the clip.
    ''' </summary>
    Public Sub DrawFormBackground(ByVal draw As BDrawing, ByVal baseRect As Rectangle, ByVal clipRect As Rectangle, ByVal offset As Point, ByVal barHeight As Integer) Implements IControlSkin.DrawFormBackground
        Dim g As Graphics = Graph(draw)
        Fill(g, clipRect, draw.BaseColor)
        ' The status bar strip at the bottom of the form, in the clip's coordinates.
        Dim barTop As Integer = baseRect.Bottom - barHeight - offset.Y
        If barHeight > 0 AndAlso barTop < clipRect.Bottom Then
            Line(g, BDrawing.GetShadowColor(draw.BaseColor), clipRect.X, barTop, clipRect.Right - 1, barTop)
        End If
    End Sub

#End Region

#Region "Lists, scrollbars, image controls"

    Public Sub DrawListBoxBackground(ByVal draw As BDrawing, ByVal rect As Rectangle) Implements IControlSkin.DrawListBoxBackground
        Fill(Graph(draw), rect, m_Colors.SkinListBoxBackgroundBrushColor)
    End Sub

    ''' <summary>
    ''' Checked, pressed or focused items get the selection fill, and hover adds an outline, so a
    ''' hovered selected item gets both.
    ''' </summary>
    Public Sub DrawListBoxElement(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal state As ControlState) Implements IControlSkin.DrawListBoxElement
        Dim g As Graphics = Graph(draw)
        If Has(state, ControlState.Checked) OrElse Has(state, ControlState.Pressed) OrElse Has(state, ControlState.Focus) Then
            Fill(g, rect, m_Colors.SkinListBoxSelectedBrushColor)
        End If
        If Has(state, ControlState.Hover) Then Outline(g, rect, m_Colors.SkinListBoxHoverPenColor)
    End Sub

    Public Sub DrawImageControlBackground(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal state As ControlState) Implements IControlSkin.DrawImageControlBackground
        Fill(Graph(draw), rect, m_Colors.SkinImageControlBackgroundBrushColor)
    End Sub

    ''' <summary>
    ''' Priority is checked, then pressed, then hover; otherwise the normal item colour.
    ''' </summary>
    Public Sub DrawImageControlItemBackground(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal state As ControlState) Implements IControlSkin.DrawImageControlItemBackground
        Dim c As Color = m_Colors.SkinImageControlItemBackgroundBrushColor
        If Has(state, ControlState.Checked) Then
            c = m_Colors.SkinImageControlItemSelectedBackgroundBrushColor
        ElseIf Has(state, ControlState.Pressed) Then
            c = m_Colors.SkinImageControlItemPressedBackgroundBrushColor
        ElseIf Has(state, ControlState.Hover) Then
            c = m_Colors.SkinImageControlItemHoverBackgroundBrushColor
        End If
        Fill(Graph(draw), rect, c)
    End Sub

    ''' <summary>
    ''' Checked beats hover; pressed has no border colour of its own.
    ''' </summary>
    Public Sub DrawImageControlItemBorder(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal state As ControlState) Implements IControlSkin.DrawImageControlItemBorder
        Dim c As Color = m_Colors.SkinImageControlPenColor
        If Has(state, ControlState.Checked) Then
            c = m_Colors.SkinImageControlCheckedPenColor
        ElseIf Has(state, ControlState.Hover) Then
            c = m_Colors.SkinImageControlHoverPenColor
        End If
        Outline(Graph(draw), rect, c)
    End Sub

    ''' <summary>
    ''' A disabled bar blends the inlay colour toward light grey with weight 128.
    ''' </summary>
    Public Sub DrawScrollBarBackground(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal sbState As ControlState) Implements IControlSkin.DrawScrollBarBackground
        Fill(Graph(draw), rect, If(Has(sbState, ControlState.Disabled), ColorAndStyle.Blend(m_Colors.Inlay, Color.LightGray, 128), m_Colors.Inlay))
    End Sub

    Public Sub DrawScrollBarBorder(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal sbState As ControlState, ByVal isHorizontal As Boolean) Implements IControlSkin.DrawScrollBarBorder
        Outline(Graph(draw), rect, m_Colors.SkinHeaderSeparatorPenColor)
    End Sub

    ''' <summary>
    ''' Both arrow buttons are laid out by GetScrollBarButtonRect in local coordinates, then moved
    ''' to rect's location. The button equal to buttonRect, or button sbButton when buttonRect is
    ''' set, gets the full state. The other keeps only the Disabled bit, so a disabled bar stays
    ''' disabled. Arrows are inset 4 px and coloured from the overall state.
    ''' </summary>
    Public Sub DrawScrollBarButtons(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal buttonRect As Rectangle, ByVal buttonState As ControlState, ByVal isHorizontal As Boolean, ByVal sbButton As Integer) Implements IControlSkin.DrawScrollBarButtons
        Dim g As Graphics = Graph(draw)
        For b As Integer = 1 To 2
            Dim r As Rectangle = GetScrollBarButtonRect(b, rect.Size, 0, 0, isHorizontal)
            r.Offset(rect.Location)
            ' Only the button under the pointer takes the hover/pressed state.
            Dim st As ControlState = If(r.Equals(buttonRect) OrElse (sbButton = b AndAlso Not buttonRect.IsEmpty), buttonState, buttonState And ControlState.Disabled)
            DrawButton(draw, r, st)
            Dim dir As DrawDirection
            If isHorizontal Then
                dir = If(b = 1, DrawDirection.Left, DrawDirection.Right)
            Else
                dir = If(b = 1, DrawDirection.Up, DrawDirection.Down)
            End If
            DrawTriangle(draw, Rectangle.Inflate(r, -4, -4), FontColor(buttonState), dir)
        Next
    End Sub

    ''' <summary>
    ''' The slider uses layout index 3 (the mover), is moved into rect, and is painted as a button
    ''' in the slider's state.
    ''' </summary>
    Public Sub DrawScrollBarSlider(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal sliderPos As Integer, ByVal sliderSize As Integer, ByVal sliderState As ControlState, ByVal isHorizontal As Boolean) Implements IControlSkin.DrawScrollBarSlider
        Dim r As Rectangle = GetScrollBarButtonRect(3, rect.Size, sliderPos, sliderSize, isHorizontal)
        r.Offset(rect.Location)
        DrawButton(draw, r, sliderState)
    End Sub

    ''' <summary>
    ''' b: 1 up/left arrow, 2 down/right arrow, 3 mover, 4 page up, 5 page down, anything else
    ''' an empty rectangle. Each arrow button is the bar's thickness plus one pixel long and the
    ''' mover starts moverPos behind the first arrow button.
    ''' </summary>
    Public Function GetScrollBarButtonRect(ByVal b As Integer, ByVal sbSize As Size, ByVal moverPos As Integer, ByVal moverSize As Integer, ByVal isHorizontal As Boolean) As Rectangle Implements IControlSkin.GetScrollBarButtonRect
        ' Example: a vertical bar 16×200 with moverPos 30 and moverSize 40. The up arrow covers
        ' 0..16 (17 px) and page up covers 17..46. The mover starts at 47, page down runs from 87
        ' for 200−17−87 = 96 px, and the down arrow starts at 183. A negative size is clamped to
        ' 0.
        Dim thick As Integer = If(isHorizontal, sbSize.Height, sbSize.Width)
        Dim length As Integer = If(isHorizontal, sbSize.Width, sbSize.Height)
        Dim start As Integer, size As Integer
        Select Case b
            Case 1
                start = 0 : size = thick + 1
            Case 2
                start = length - thick - 1 : size = thick + 1
            Case 3
                start = moverPos + thick + 1 : size = moverSize
            Case 4
                start = thick + 1 : size = moverPos
            Case 5
                start = moverPos + thick + 1 + moverSize : size = length - thick - 1 - start
            Case Else
                Return Rectangle.Empty
        End Select
        If size < 0 Then size = 0
        If isHorizontal Then Return New Rectangle(start, 0, size, thick)
        Return New Rectangle(0, start, thick, size)
    End Function

#End Region

#Region "Tags, explorer, start bar, dashboard"

    ''' <summary>
    ''' Returns the fill colour first and the border colour second. Selection (checked, pressed or
    ''' focus) beats hover.
    ''' </summary>
    Private Function TagColors(ByVal state As ControlState) As Color()
        If Has(state, ControlState.Checked) OrElse Has(state, ControlState.Pressed) OrElse Has(state, ControlState.Focus) Then
            Return New Color() {m_Colors.SkinTagInputSelectedBrushColor, m_Colors.SkinTagInputSelectedPenColor}
        ElseIf Has(state, ControlState.Hover) Then
            Return New Color() {m_Colors.SkinTagInputHoverBrushColor, m_Colors.SkinTagInputHoverPenColor}
        End If
        Return New Color() {m_Colors.SkinTagInputBrushColor, m_Colors.SkinTagInputPenColor}
    End Function

    ''' <summary>
    ''' From the left: a 3 px margin, then up to two icons, each 16 px times Zoom (capped at
    ''' height−2) followed by 2 px. From the right: a 3 px margin, then the cross button unless the
    ''' tag is disabled or read-only. The text gets the space between, in italic when the tag has
    ''' remarks. isHoverButton, not the state, picks the hover cross image.
    ''' </summary>
    Public Sub DrawTag(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal text As String, ByVal iconName As String, ByVal secondIconName As String, ByVal state As ControlState, ByVal renderingSubStyle As String, Optional ByVal hasRemarks As Boolean = False, Optional ByVal isHoverButton As Boolean = False) Implements IControlSkin.DrawTag
        Dim g As Graphics = Graph(draw)
        Fill(g, rect, TagColors(state)(0))
        DrawTagBorder(draw, rect, state)
        Dim x As Integer = rect.X + 3
        For Each name As String In New String() {iconName, secondIconName}
            Dim img As Bitmap = FindImage(name)
            If img IsNot Nothing Then
                Dim s As Integer = Math.Min(CInt(16 * Zoom), rect.Height - 2)
                DrawImageAt(g, img, New Rectangle(x, rect.Y + (rect.Height - s) \ 2, s, s), Has(state, ControlState.Disabled))
                x += s + 2
            End If
        Next
        ' The cross button closes the tag at the right edge.
        Dim cross As Image = If(isHoverButton, GetTagCrossHoverButtonImage(), GetTagCrossButtonImage())
        Dim right As Integer = rect.Right - 3
        If cross IsNot Nothing AndAlso Not Has(state, ControlState.Disabled) AndAlso Not Has(state, ControlState.ROnly) Then
            right -= cross.Width
            g.DrawImage(cross, New Rectangle(right, rect.Y + (rect.Height - cross.Height) \ 2, cross.Width, cross.Height))
            right -= 2
        End If
        Using f As New Font(m_Font, If(hasRemarks, FontStyle.Italic, FontStyle.Regular))
            DrawStr(g, text, f, FontColor(state), New Rectangle(x, rect.Y, Math.Max(0, right - x), rect.Height), TextAlignment.Left, TextAlignment.Center, StringTrimming.EllipsisCharacter)
        End Using
    End Sub

    Public Sub DrawTagBorder(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal state As ControlState) Implements IControlSkin.DrawTagBorder
        Outline(Graph(draw), rect, TagColors(state)(1))
    End Sub

    ''' <summary>
    ''' Follows DrawTag's layout so that a tag measured here fits when it is drawn. It adds 6 px for
    ''' the two 3 px margins, 16 px times Zoom plus 2 per icon found, the rounded-up text width, and
    ''' the cross width plus 2 when the cross is shown. Example: one icon, 50.2 px of text and a 12
    ''' px cross on an enabled tag give 6 + 18 + 51 + 14 = 89.
    ''' </summary>
    Public Function GetTagWidth(ByVal g As Graphics, ByVal text As String, ByVal iconName As String, ByVal secondIconName As String, ByVal state As ControlState, ByVal renderingSubStyle As String, Optional ByVal hasRemarks As Boolean = False) As Integer Implements IControlSkin.GetTagWidth
        ' The same parts DrawTag lays out: margins, icons, text and the cross button.
        Dim w As Integer = 6
        For Each name As String In New String() {iconName, secondIconName}
            If FindImage(name) IsNot Nothing Then w += CInt(16 * Zoom) + 2
        Next
        Using f As New Font(m_Font, If(hasRemarks, FontStyle.Italic, FontStyle.Regular))
            w += CInt(Math.Ceiling(MeasureString(g, text, f).Width))
        End Using
        Dim cross As Image = GetTagCrossButtonImage()
        If cross IsNot Nothing AndAlso Not Has(state, ControlState.Disabled) AndAlso Not Has(state, ControlState.ROnly) Then w += cross.Width + 2
        Return w
    End Function

    ''' <summary>
    ''' The active button uses the plain three-part images and bold text; the others use the _N set.
    ''' Hover lays a translucent focus colour over the whole button. The icon is 16 px times Zoom, 6
    ''' px from the left edge, with 4 px before the text, and the text stops 4 px short of the right
    ''' edge.
    ''' </summary>
    Public Sub DrawExplorerButton(ByVal g As Graphics, ByVal rect As Rectangle, ByVal text As String, ByVal iconKey As String, ByVal indexButton As Integer, ByVal activeIndexButton As Integer, ByVal countButton As Integer, ByVal state As ControlState) Implements IControlSkin.DrawExplorerButton
        ' _N images are the non-active buttons.
        Dim sfx As String = If(indexButton = activeIndexButton, "", "_N")
        DrawThreePart(g, rect, FindImage("ExplorerButtonL" & sfx), FindImage("ExplorerButtonC" & sfx), FindImage("ExplorerButtonR" & sfx))
        If Has(state, ControlState.Hover) Then Fill(g, rect, Color.FromArgb(70, m_Colors.GetColor("MenuFocus")))
        Dim x As Integer = rect.X + 6
        Dim img As Bitmap = FindImage(iconKey)
        If img IsNot Nothing Then
            Dim s As Integer = CInt(16 * Zoom)
            g.DrawImage(img, New Rectangle(x, rect.Y + (rect.Height - s) \ 2, s, s))
            x += s + 4
        End If
        DrawStr(g, text, If(indexButton = activeIndexButton, m_ActiveFont, m_Font), FontColor(state), New Rectangle(x, rect.Y, Math.Max(0, rect.Right - x - 4), rect.Height), TextAlignment.Left, TextAlignment.Center, StringTrimming.EllipsisCharacter)
    End Sub

    ''' <summary>
    ''' Only the centre bitmap, stretched across all of rect; nothing is drawn when it is missing.
    ''' </summary>
    Public Sub DrawExplorerBackground(ByVal g As Graphics, ByVal rect As Rectangle, ByVal state As ControlState) Implements IControlSkin.DrawExplorerBackground
        DrawThreePart(g, rect, Nothing, FindImage("ExplorerBackground"), Nothing)
    End Sub

    ''' <summary>
    ''' The width covers only the margins and the icon: 12 px, plus 16 times Zoom plus 4 when the
    ''' icon exists. The height is the explorer height. Text width is not included.
    ''' </summary>
    Public Function GetExplorerButtonSize(ByVal g As Graphics, ByVal iconName As String, ByVal indexButton As Integer, ByVal activeIndexButton As Integer, ByVal countButton As Integer, ByVal state As ControlState) As Size Implements IControlSkin.GetExplorerButtonSize
        Dim w As Integer = 12 + If(FindImage(iconName) IsNot Nothing, CInt(16 * Zoom) + 4, 0)
        Return New Size(w, GetExplorerHeight)
    End Function

    ''' <summary>
    ''' The side padding equals the widths of the active cap images, or 4 px for a missing cap.
    ''' </summary>
    Public Function GetExplorerMeasurment(ByVal index As Integer) As ControlMeasurement Implements IControlSkin.GetExplorerMeasurment
        Dim m As New ControlMeasurement
        Dim l As Bitmap = FindImage("ExplorerButtonL")
        Dim r As Bitmap = FindImage("ExplorerButtonR")
        m.Padding = New Padding(If(l Is Nothing, 4, l.Width), 0, If(r Is Nothing, 4, r.Width), 0)
        Return m
    End Function

    ''' <summary>
    ''' Any missing part is simply skipped by DrawThreePart.
    ''' </summary>
    Public Sub DrawStartBarBackground(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal subStyle As String) Implements IControlSkin.DrawStartBarBackground
        DrawThreePart(Graph(draw), rect, FindImage("StartBarBackgroundL"), FindImage("StartBarBackgroundC"), FindImage("StartBarBackgroundR"))
    End Sub

    Public Sub DrawStartBarBoard(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal substyle As String) Implements IControlSkin.DrawStartBarBoard
        DrawThreePart(Graph(draw), rect, FindImage("StartBarBoardL"), FindImage("StartBarBoardC"), FindImage("StartBarBoardR"))
    End Sub

    ''' <summary>
    ''' A separator is a shadow and white pair of vertical lines at the centre, inset 4 px at the
    ''' top and bottom. Otherwise, on hover or press, the bitmap named prefix plus effect name is
    ''' stretched over rect, or a translucent focus fill is used. The item image is then drawn as
    ''' the largest square that fits rect shrunk by distBetweenEffect on each side, centred.
    ''' Example: 40×36 with distance 4 gives a 28 px square.
    ''' </summary>
    Public Sub DrawStartBarItem(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal distBetweenEffect As Integer, ByVal imageKey As String, ByVal prefixName As String, ByVal effectName As String, ByVal subStyle As String, ByVal state As ControlState, ByVal isSeparator As Boolean) Implements IControlSkin.DrawStartBarItem
        Dim g As Graphics = Graph(draw)
        If isSeparator Then
            Dim x As Integer = rect.X + rect.Width \ 2
            Line(g, BDrawing.GetShadowColor(m_Colors.Surface), x, rect.Y + 4, x, rect.Bottom - 5)
            Line(g, Color.White, x + 1, rect.Y + 4, x + 1, rect.Bottom - 5)
            Return
        End If
        If Has(state, ControlState.Hover) OrElse Has(state, ControlState.Pressed) Then
            Dim effect As Bitmap = FindImage(If(prefixName, "") & If(effectName, ""))
            If effect IsNot Nothing Then
                g.DrawImage(effect, rect)
            Else
                Fill(g, rect, Color.FromArgb(If(Has(state, ControlState.Pressed), 160, 70), m_Colors.GetColor("MenuFocus")))
            End If
        End If
        Dim img As Bitmap = FindImage(imageKey)
        If img IsNot Nothing Then
            Dim inner As Rectangle = Rectangle.Inflate(rect, -Math.Max(0, distBetweenEffect), -Math.Max(0, distBetweenEffect))
            Dim s As Integer = Math.Min(inner.Width, inner.Height)
            DrawImageAt(g, img, AlignIn(inner, New Size(s, s), IconAlignment.Center, IconAlignment.Center), Has(state, ControlState.Disabled))
        End If
    End Sub

    ''' <summary>
    ''' Only the skin resources are consulted, not the portal cache. An unknown or empty name gives
    ''' a 32 px times Zoom square.
    ''' </summary>
    Public Function GetStartBarItemMeasure(ByVal startBarItemName As String) As Size Implements IControlSkin.GetStartBarItemMeasure
        Dim img As Bitmap = Nothing
        If Not String.IsNullOrEmpty(startBarItemName) AndAlso Images().TryGetValue(startBarItemName, img) Then Return img.Size
        Return New Size(CInt(32 * Zoom), CInt(32 * Zoom))
    End Function

    ''' <summary>
    ''' The title gradient runs from the Title colour at the top to SelectedTitle at the bottom.
    ''' With a button, the text area stops at the button's width plus 4 px before the right edge.
    ''' </summary>
    Public Sub DrawDashBoardTitleBar(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal text As String, ByVal iconKey As String, ByVal isButton As Boolean) Implements IControlSkin.DrawDashBoardTitleBar
        Dim g As Graphics = Graph(draw)
        Gradient(g, rect, m_Colors.GetColor("Title"), m_Colors.GetColor("SelectedTitle"), True)
        Dim x As Integer = rect.X + 4
        Dim img As Bitmap = FindImage(iconKey)
        If img IsNot Nothing Then
            Dim s As Integer = Math.Min(CInt(16 * Zoom), rect.Height)
            g.DrawImage(img, New Rectangle(x, rect.Y + (rect.Height - s) \ 2, s, s))
            x += s + 4
        End If
        Dim right As Integer = rect.Right - If(isButton, GetDashBoardButtonSize.Width + 4, 0)
        DrawStr(g, text, m_ActiveFont, m_Colors.GetColor("TitleCaption"), New Rectangle(x, rect.Y, Math.Max(0, right - x), rect.Height), TextAlignment.Left, TextAlignment.Center, StringTrimming.EllipsisCharacter)
    End Sub

    ''' <summary>
    ''' The button face is drawn only on hover or press; otherwise just the arrow is drawn, inset 4
    ''' px.
    ''' </summary>
    Public Sub DrawDashBoardButton(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal buttonKey As DashBoardButtonKey, ByVal state As ControlState) Implements IControlSkin.DrawDashBoardButton
        If Has(state, ControlState.Hover) OrElse Has(state, ControlState.Pressed) Then DrawButton(draw, rect, state)
        ' An expanded board shows an up arrow (collapse), a collapsed one a down arrow.
        DrawTriangle(draw, Rectangle.Inflate(rect, -4, -4), m_Colors.GetColor("TitleCaption"),
                     If(buttonKey = DashBoardButtonKey.Expanded, DrawDirection.Up, DrawDirection.Down))
    End Sub

    ''' <summary>
    ''' Right-aligned with a 2 px margin and centred on the title-bar height rather than on rect's
    ''' height. Example: rect right edge 300 and top 50 place the 16 px button at (282,52).
    ''' </summary>
    Public Function CalculateDashBoardButtonPosition(ByVal rect As Rectangle) As Point Implements IControlSkin.CalculateDashBoardButtonPosition
        Dim s As Size = GetDashBoardButtonSize
        Return New Point(rect.Right - s.Width - 2, rect.Y + (GetDashBoardTitleBarHeight - s.Height) \ 2)
    End Function

    ''' <summary>
    ''' In edit mode a 1 px dot is drawn every 10 px in both directions, starting at rect's
    ''' top-left, in a shadow of the surface colour. The dot count grows with the area: a 1000×800
    ''' rect gets 100 × 80 = 8000 dots.
    ''' </summary>
    Public Sub DrawHostBackGround(ByVal g As Graphics, ByVal rect As Rectangle, ByVal isEditmode As Boolean) Implements IControlSkin.DrawHostBackGround
        Fill(g, rect, m_Colors.Surface)
        If isEditmode Then
            ' A grid of dots shows the layout mode.
            Using b As New SolidBrush(BDrawing.GetShadowColor(m_Colors.Surface))
                For y As Integer = rect.Y To rect.Bottom - 1 Step 10
                    For x As Integer = rect.X To rect.Right - 1 Step 10
                        g.FillRectangle(b, x, y, 1, 1)
                    Next
                Next
            End Using
        End If
    End Sub

    Public Sub DrawDashBoardBorder(ByVal g As Graphics, ByVal rect As Rectangle) Implements IControlSkin.DrawDashBoardBorder
        Outline(g, rect, m_Colors.GetColor("ContainerBorder"))
    End Sub

#End Region

#Region "Lines and cells"

    ''' <summary>
    ''' Example: a left edge from (0,0) to (0,10) draws its shadow line there and its light line
    ''' from (1,0) to (1,10).
    ''' </summary>
    Public Sub DrawLineShadow(ByVal draw As BDrawing, ByVal sPoint As Point, ByVal ePoint As Point, ByVal edge As Edge) Implements IControlSkin.DrawLineShadow
        Dim g As Graphics = Graph(draw)
        Line(g, BDrawing.GetShadowColor(draw.BaseColor), sPoint.X, sPoint.Y, ePoint.X, ePoint.Y)
        ' The light line lies on the inner side of the edge.
        Dim dx As Integer = 0, dy As Integer = 0
        Select Case edge
            Case Edge.left : dx = 1
            Case Edge.right : dx = -1
            Case Edge.top : dy = 1
            Case Edge.bottom : dy = -1
        End Select
        Line(g, BDrawing.GetSunColor(draw.BaseColor), sPoint.X + dx, sPoint.Y + dy, ePoint.X + dx, ePoint.Y + dy)
    End Sub

    ''' <summary>
    ''' Every grid line uses the fixed grid line colour, whatever the direction.
    ''' </summary>
    Public Sub DrawLine(ByVal draw As BDrawing, ByVal sPoint As Point, ByVal ePoint As Point, ByVal horizontal As Boolean) Implements IControlSkin.DrawLine
        Line(Graph(draw), GridLineColor, sPoint.X, sPoint.Y, ePoint.X, ePoint.Y)
    End Sub

    ''' <summary>
    ''' Each call builds a pen with the given dash style and disposes it after the single line.
    ''' </summary>
    Public Sub DrawLine(ByVal draw As BDrawing, ByVal sPoint As Point, ByVal ePoint As Point, ByVal c As Color, ByVal style As DashStyle) Implements IControlSkin.DrawLine
        Using p As New Pen(c)
            p.DashStyle = style
            Graph(draw).DrawLine(p, sPoint, ePoint)
        End Using
    End Sub

    Public Sub DrawLine(ByVal draw As BDrawing, ByVal sPoint As PointF, ByVal ePoint As PointF, ByVal c As Color, ByVal style As DashStyle, ByVal width As Integer) Implements IControlSkin.DrawLine
        Using p As New Pen(c, width)
            p.DashStyle = style
            Graph(draw).DrawLine(p, sPoint, ePoint)
        End Using
    End Sub

    Public Sub DrawRectangleBorder(ByVal Draw As BDrawing, ByVal rect As Rectangle, ByVal color As Color) Implements IControlSkin.DrawRectangleBorder
        Outline(Graph(Draw), rect, color)
    End Sub

    Public Sub DrawCell(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal baseColor As Color) Implements IControlSkin.DrawCell
        Fill(Graph(draw), rect, baseColor)
    End Sub

    Public Sub DrawCell(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal imageName As String) Implements IControlSkin.DrawCell
        Dim img As Bitmap = FindImage(imageName)
        If img IsNot Nothing Then Graph(draw).DrawImage(img, rect)
    End Sub

    ''' <summary>
    ''' Normal style, or an empty second colour, gives a solid fill. Other styles choose the
    ''' gradient direction, and unlisted styles run horizontally. Unlike Fill, baseColor is not
    ''' tested for Color.Empty.
    ''' </summary>
    Public Sub DrawCell(ByVal draw As BDrawing, ByVal rect As RectangleF, ByVal baseColor As Color, ByVal blurColor As Color, ByVal bgStyle As ColorStyle) Implements IControlSkin.DrawCell
        If rect.Width <= 0 OrElse rect.Height <= 0 Then Return
        Dim g As Graphics = Graph(draw)
        If bgStyle = ColorStyle.Normal OrElse blurColor.IsEmpty Then
            Using b As New SolidBrush(baseColor)
                g.FillRectangle(b, rect)
            End Using
            Return
        End If
        Dim mode As LinearGradientMode
        Select Case bgStyle
            Case ColorStyle.LinearGradient_Vertical : mode = LinearGradientMode.Vertical
            Case ColorStyle.LinearGradient_BackwardDiagonal : mode = LinearGradientMode.BackwardDiagonal
            Case ColorStyle.LinearGradient_ForwardDiagonal : mode = LinearGradientMode.ForwardDiagonal
            Case Else : mode = LinearGradientMode.Horizontal
        End Select
        Using b As New LinearGradientBrush(rect, baseColor, blurColor, mode)
            g.FillRectangle(b, rect)
        End Using
    End Sub

    ''' <summary>
    ''' Only the right and bottom edges get a border line.
    ''' </summary>
    Public Sub DrawLeftCell(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal baseColor As Color, ByVal borderColor As Color) Implements IControlSkin.DrawLeftCell
        Dim g As Graphics = Graph(draw)
        Fill(g, rect, baseColor)
        Line(g, borderColor, rect.Right - 1, rect.Y, rect.Right - 1, rect.Bottom - 1)
        Line(g, borderColor, rect.X, rect.Bottom - 1, rect.Right - 1, rect.Bottom - 1)
    End Sub

    Public Sub DrawTopCell(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal baseColor As Color, ByVal borderColor As Color) Implements IControlSkin.DrawTopCell
        Dim g As Graphics = Graph(draw)
        Fill(g, rect, baseColor)
        Line(g, borderColor, rect.X, rect.Bottom - 1, rect.Right - 1, rect.Bottom - 1)
        Line(g, borderColor, rect.Right - 1, rect.Y, rect.Right - 1, rect.Bottom - 1)
    End Sub

    ''' <summary>
    ''' Horizontal orientation draws only the bottom line; any other orientation draws only the
    ''' right line.
    ''' </summary>
    Public Sub DrawCenterCell(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal baseColor As Color, ByVal borderColor As Color, ByVal orient As Orientation) Implements IControlSkin.DrawCenterCell
        Dim g As Graphics = Graph(draw)
        Fill(g, rect, baseColor)
        If orient = Orientation.Horizontal Then
            Line(g, borderColor, rect.X, rect.Bottom - 1, rect.Right - 1, rect.Bottom - 1)
        Else
            Line(g, borderColor, rect.Right - 1, rect.Y, rect.Right - 1, rect.Bottom - 1)
        End If
    End Sub

    Public Sub DrawCellBorder(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal baseColor As Color) Implements IControlSkin.DrawCellBorder
        Outline(Graph(draw), rect, baseColor)
    End Sub

    Public Sub DrawCellWithBorder(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal baseColor As Color, ByVal borderColor As Color) Implements IControlSkin.DrawCellWithBorder
        Fill(Graph(draw), rect, baseColor)
        Outline(Graph(draw), rect, borderColor)
    End Sub

    Public Sub DrawCellWithBorder(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal imageName As String, ByVal borderColor As Color) Implements IControlSkin.DrawCellWithBorder
        DrawCell(draw, rect, imageName)
        Outline(Graph(draw), rect, borderColor)
    End Sub

    ''' <summary>
    ''' The order is a solid fill, then a backward-diagonal hatch whose lines are the fill colour
    ''' darkened by 0.9 and whose background is the fill colour itself, then the border.
    ''' </summary>
    Public Sub DrawCellBlank(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal Color As Color, ByVal BorderColor As Color) Implements IControlSkin.DrawCellBlank
        Dim g As Graphics = Graph(draw)
        Fill(g, rect, Color)
        ' A blank day is hatched.
        Using b As New HatchBrush(HatchStyle.BackwardDiagonal, ColorAndStyle.Darken(Color, 0.9F), Color)
            If rect.Width > 0 AndAlso rect.Height > 0 Then g.FillRectangle(b, rect)
        End Using
        Outline(g, rect, BorderColor)
    End Sub

    ''' <summary>
    ''' A 2 px pen on a rectangle inset by one pixel keeps the thick border inside rect. Rectangles
    ''' of 2 px or less in either direction get no border.
    ''' </summary>
    Public Sub DrawProcessingCell(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal fillColor As Color, ByVal borderColor As Color) Implements IControlSkin.DrawProcessingCell
        Dim g As Graphics = Graph(draw)
        Gradient(g, rect, ColorAndStyle.Brighten(fillColor, 0.5F), fillColor, True)
        Using p As New Pen(borderColor, 2)
            If rect.Width > 2 AndAlso rect.Height > 2 Then g.DrawRectangle(p, rect.X + 1, rect.Y + 1, rect.Width - 2, rect.Height - 2)
        End Using
    End Sub

    ''' <summary>
    ''' Each triangle fills rect. Left and Right point to the vertical centre, Up and Down to the
    ''' horizontal centre. RightUp is a corner triangle with its right angle at the top-right. Any
    ''' other direction draws nothing.
    ''' </summary>
    Public Sub DrawTriangle(ByVal draw As BDrawing, ByVal rect As Rectangle, ByVal backColor As Color, ByVal dir As DrawDirection) Implements IControlSkin.DrawTriangle
        If rect.Width <= 0 OrElse rect.Height <= 0 Then Return
        Dim pts() As Point
        Dim cx As Integer = rect.X + rect.Width \ 2, cy As Integer = rect.Y + rect.Height \ 2
        Select Case dir
            Case DrawDirection.Left
                pts = {New Point(rect.Right, rect.Y), New Point(rect.Right, rect.Bottom), New Point(rect.X, cy)}
            Case DrawDirection.Right
                pts = {New Point(rect.X, rect.Y), New Point(rect.X, rect.Bottom), New Point(rect.Right, cy)}
            Case DrawDirection.Up
                pts = {New Point(rect.X, rect.Bottom), New Point(rect.Right, rect.Bottom), New Point(cx, rect.Y)}
            Case DrawDirection.RightUp
                pts = {New Point(rect.Right, rect.Y), New Point(rect.Right, rect.Bottom), New Point(rect.X, rect.Y)}
            Case DrawDirection.Down
                pts = {New Point(rect.X, rect.Y), New Point(rect.Right, rect.Y), New Point(cx, rect.Bottom)}
            Case Else
                Return
        End Select
        Using b As New SolidBrush(backColor)
            Graph(draw).FillPolygon(b, pts)
        End Using
    End Sub

#End Region

#Region "Styles"

    ''' <summary>
    ''' The background and border start as the day colours, and only the first matching indication
    ''' changes them. InActive is tested on its own, so it adds the disabled text colour and alpha
    ''' 128 to any of those cases, an inactive selected day included.
    ''' </summary>
    Public Function GetCalendarStyle(ByVal indication As CalendarIndication) As CalendarStyle Implements IControlSkin.GetCalendarStyle
        Dim s As New CalendarStyle
        s.BackgroundColor = m_Colors.SkinBrushDaysBGColor
        s.BorderColor = m_Colors.SkinHeaderSeparatorPenColor
        ' The strongest indication decides: selection, then today, then holidays, then work time.
        If (indication And CalendarIndication.Selected) = CalendarIndication.Selected Then
            s.BackgroundColor = m_Colors.GetColor("Focus")
            s.BorderFillColor = m_Colors.SkinCalendarAllDaySelectedColor
        ElseIf (indication And CalendarIndication.Today) = CalendarIndication.Today Then
            s.BorderColor = Color.LightCoral
            s.BorderFillColor = Color.FromArgb(255, 235, 235)
        ElseIf (indication And CalendarIndication.Holidays) = CalendarIndication.Holidays Then
            s.BackgroundColor = Color.FromArgb(212, 227, 247)
        ElseIf (indication And CalendarIndication.WorkTime) = CalendarIndication.WorkTime Then
            s.BackgroundColor = Color.White
        End If
        If (indication And CalendarIndication.InActive) = CalendarIndication.InActive Then
            s.TextColor = m_Colors.SkinDisabledFontBrushColor
            s.AlphaComponent = 128
        End If
        Return s
    End Function

    ''' <summary>
    ''' Returns a new GanttStyle without setting any of its fields here.
    ''' </summary>
    Public Function GetGanttStyle() As GanttStyle Implements IControlSkin.GetGanttStyle
        Return New GanttStyle
    End Function

    ''' <summary>
    ''' A dragged field reuses the normal light and dark border colours; only its back colour
    ''' changes.
    ''' </summary>
    Public Function GetPivotStyle() As PivotStyle Implements IControlSkin.GetPivotStyle
        Dim s As New PivotStyle
        s.FieldCollectionColor = m_Colors.Inlay
        s.BorderLightColor = BDrawing.GetSunColor(m_Colors.Inlay)
        s.BorderDarkColor = BDrawing.GetShadowColor(m_Colors.Inlay)
        s.DraggingFieldBackColor = m_Colors.GetColor("Focus")
        s.BorderDraggingFieldLightColor = s.BorderLightColor
        s.BorderDraggingFieldDarkColor = s.BorderDarkColor
        s.ControlBorderColor = m_Colors.GetColor("ContainerBorder")
        s.HeaderBorderColor = m_Colors.SkinHeaderSeparatorPenColor
        s.RowOutterBackColor = OLAPDefaultRowsColorOuter
        s.RowInnerBackColor = OLAPDefaultRowsColorInner
        s.ColumnOutterBackColor = OLAPDefaultColsColorOuter
        s.ColumnInnerBackColor = OLAPDefaultColsColorInner
        Return s
    End Function

    Public Function GetChartStyle() As ChartStyle Implements IControlSkin.GetChartStyle
        Return New ChartStyle
    End Function

#End Region

#Region "Fonts, colours and sizes"

    ''' <summary>
    ''' The returned font belongs to the skin and is disposed with it.
    ''' </summary>
    Public ReadOnly Property Font() As Font Implements IControlSkin.Font
        Get
            Return m_Font
        End Get
    End Property

    Public ReadOnly Property ActiveFont() As Font Implements IControlSkin.ActiveFont
        Get
            Return m_ActiveFont
        End Get
    End Property

    Public ReadOnly Property FocusFont() As Font Implements IControlSkin.FocusFont
        Get
            Return m_FocusFont
        End Get
    End Property

    Public ReadOnly Property GridCellFont() As Font Implements IControlSkin.GridCellFont
        Get
            Return m_GridCellFont
        End Get
    End Property

    ''' <summary>
    ''' The back colour of an editable field in the given state on a container of colour c:
    ''' white when normal, the focus colour when focused, light red when it needs correcting,
    ''' the container's own colour when disabled or read-only. A colour set for a state and
    ''' container colour takes precedence.
    ''' </summary>
    Default Public Property SpecialControlColor(ByVal state As ControlState, ByVal c As Color) As Color Implements IControlSkin.SpecialControlColor
        Get
            ' A stored colour matches only the exact state and container colour it was set for.
            ' After that the order is correction, then disabled or read-only, then focus. Example:
            ' Disabled Or Focus on a grey container returns the grey.
            Dim stored As Color
            If m_SpecialColors.TryGetValue(SpecialKey(state, c), stored) Then Return stored
            If Has(state, ControlState.RequiresCorrection) Then Return Color.FromArgb(255, 210, 210)
            If Has(state, ControlState.Disabled) OrElse Has(state, ControlState.ROnly) Then Return c
            If Has(state, ControlState.Focus) Then Return InputBackColor
            Return Color.White
        End Get
        Set(ByVal value As Color)
            ' Adds or replaces the entry for that state and colour. The table only grows and lives
            ' as long as the skin.
            m_SpecialColors(SpecialKey(state, c)) = value
        End Set
    End Property

    Public ReadOnly Property BaseColor() As Color Implements IControlSkin.BaseColor
        Get
            Return m_Colors.SkinInitedBaseColor1
        End Get
    End Property

    Public ReadOnly Property TabDefaultBrushColor() As Color Implements IControlSkin.TabDefaultBrushColor
        Get
            Return m_Colors.Container
        End Get
    End Property

    Public ReadOnly Property InputBackColor() As Color Implements IControlSkin.InputBackColor
        Get
            Return m_Colors.SkinInputBackColor
        End Get
    End Property

    Public ReadOnly Property InputBaseColor() As Color Implements IControlSkin.InputBaseColor
        Get
            Return m_Colors.SkinInputBaseColor
        End Get
    End Property

    Public ReadOnly Property InputNormalPenColor() As Color Implements IControlSkin.InputNormalPenColor
        Get
            ' Worked out on each read from the input base colour, so it always follows that
            ' colour.
            Return BDrawing.GetShadowColor(m_Colors.SkinInputBaseColor)
        End Get
    End Property

    Public ReadOnly Property SplitterPressedColor() As Color Implements IControlSkin.SplitterPressedColor
        Get
            Return m_Colors.SkinSplitterPressedColor
        End Get
    End Property

    Public ReadOnly Property ControlBaseHeight() As Integer Implements IControlSkin.ControlBaseHeight
        Get
            Return CInt(20 * Zoom)
        End Get
    End Property

    Public ReadOnly Property MenuItemHeight() As Integer Implements IControlSkin.MenuItemHeight
        Get
            ' The height of the menu item bitmaps.
            Return CInt(22 * Zoom)
        End Get
    End Property

    Public ReadOnly Property ContainerCaptionHeight() As Integer Implements IControlSkin.ContainerCaptionHeight
        Get
            Return CInt(19 * Zoom)
        End Get
    End Property

    ''' <summary>
    ''' A splitter with minimize/maximize buttons is as thick as the button bitmaps (6 px).
    ''' </summary>
    Public ReadOnly Property SplitterSize(ByVal isButton As Boolean) As Integer Implements IControlSkin.SplitterSize
        Get
            ' 6 px with buttons and 4 px without; unlike most sizes here, these are not multiplied
            ' by Zoom.
            Return If(isButton, 6, 4)
        End Get
    End Property

    Public ReadOnly Property ScrollBarSize() As Integer Implements IControlSkin.ScrollBarSize
        Get
            Return CInt(16 * Zoom)
        End Get
    End Property

    Public ReadOnly Property GetExplorerHeight() As Integer Implements IControlSkin.GetExplorerHeight
        Get
            ' Follows the background bitmap's own height, or 28 px when there is none.
            Dim bmp As Bitmap = FindImage("ExplorerBackground")
            Return If(bmp Is Nothing, 28, bmp.Height)
        End Get
    End Property

    Public ReadOnly Property GetToolBarDistBetweenRows() As Integer Implements IControlSkin.GetToolBarDistBetweenRows
        Get
            Return 2
        End Get
    End Property

    Public ReadOnly Property GetDashBoardTitleBarHeight() As Integer Implements IControlSkin.GetDashBoardTitleBarHeight
        Get
            Return CInt(20 * Zoom)
        End Get
    End Property

    Public ReadOnly Property GetDashBoardButtonSize() As Size Implements IControlSkin.GetDashBoardButtonSize
        Get
            Return New Size(CInt(16 * Zoom), CInt(16 * Zoom))
        End Get
    End Property

    Public ReadOnly Property GetDashBoardBorder() As Padding Implements IControlSkin.GetDashBoardBorder
        Get
            Return New Padding(1)
        End Get
    End Property

    Public ReadOnly Property GetPageStyle() As PageStyle Implements IControlSkin.GetPageStyle
        Get
            Return PageStyle.AllTheSame
        End Get
    End Property

    ''' <summary>
    ''' Fixed at 1, so every size multiplied by Zoom in this class comes out as its plain pixel
    ''' value.
    ''' </summary>
    Public ReadOnly Property Zoom() As Single Implements IControlSkin.Zoom
        Get
            Return 1.0F
        End Get
    End Property

    Public ReadOnly Property OLAPDefaultColsColorOuter() As Color Implements IControlSkin.OLAPDefaultColsColorOuter
        Get
            Return Color.Orange
        End Get
    End Property

    Public ReadOnly Property OLAPDefaultColsColorInner() As Color Implements IControlSkin.OLAPDefaultColsColorInner
        Get
            Return Color.LightGoldenrodYellow
        End Get
    End Property

    Public ReadOnly Property OLAPDefaultRowsColorOuter() As Color Implements IControlSkin.OLAPDefaultRowsColorOuter
        Get
            Return Color.Goldenrod
        End Get
    End Property

    Public ReadOnly Property OLAPDefaultRowsColorInner() As Color Implements IControlSkin.OLAPDefaultRowsColorInner
        Get
            Return Color.Khaki
        End Get
    End Property

    Public ReadOnly Property GridLineColor() As Color Implements IControlSkin.GridLineColor
        Get
            Return Color.FromArgb(208, 215, 229)
        End Get
    End Property

    Public ReadOnly Property GridCellFontBrushColor() As Color Implements IControlSkin.GridCellFontBrushColor
        Get
            Return m_Colors.GridCellFontBrushColor
        End Get
    End Property

    Public ReadOnly Property GridHeaderFontBrushColor() As Color Implements IControlSkin.GridHeaderFontBrushColor
        Get
            Return m_Colors.GridHeaderFontBrushColor
        End Get
    End Property

    Public Function GetGridDisabledTBBackBrush(containerBackcolor As Color) As Color Implements IControlSkin.GetGridDisabledTBBackBrush
        Return ColorAndStyle.Blend(containerBackcolor, Color.LightGray, 128)
    End Function

    Public ReadOnly Property GridBackBrushColor() As Color Implements IControlSkin.GridBackBrushColor
        Get
            Return Color.White
        End Get
    End Property

    Public Function GetGridContainerBackBrushColor(containerBackcolor As Color) As Color Implements IControlSkin.GetGridContainerBackBrushColor
        Return containerBackcolor
    End Function

    Public Function GetGridRowGCBackBrushColor(containerBackcolor As Color) As Color Implements IControlSkin.GetGridRowGCBackBrushColor
        Return ColorAndStyle.Blend(containerBackcolor, Color.White, 60)
    End Function

    Public Function GetGridHeaderBackBrushColor(containerBackcolor As Color) As Color Implements IControlSkin.GetGridHeaderBackBrushColor
        Return ColorAndStyle.Blend(containerBackcolor, m_Colors.Inlay, 100)
    End Function

    Public ReadOnly Property GridCurrentFocusBrushColor() As Color Implements IControlSkin.GridCurrentFocusBrushColor
        Get
            Return m_Colors.GetColor("Focus")
        End Get
    End Property

    Public ReadOnly Property GridCurrentFocusBrushWithRulesColor() As Color Implements IControlSkin.GridCurrentFocusBrushWithRulesColor
        Get
            ' Half transparent, so a rule's own cell colour shows through.
            Return Color.FromArgb(128, m_Colors.GetColor("Focus"))
        End Get
    End Property

    Public ReadOnly Property GridCurrentNoFocusBrushColor() As Color Implements IControlSkin.GridCurrentNoFocusBrushColor
        Get
            Return Color.FromArgb(225, 225, 225)
        End Get
    End Property

    Public ReadOnly Property GridMoveRectPenColor() As Color Implements IControlSkin.GridMoveRectPenColor
        Get
            Return m_Colors.GridMoveRectPenColor
        End Get
    End Property

    Public ReadOnly Property GridMoveTriangleBrushColor() As Color Implements IControlSkin.GridMoveTriangleBrushColor
        Get
            Return m_Colors.GridMoveTriangleBrushColor
        End Get
    End Property

    Public ReadOnly Property GridSortSignBrushColor() As Color Implements IControlSkin.GridSortSignBrushColor
        Get
            Return m_Colors.GridSortSignBrushColor
        End Get
    End Property

    Public ReadOnly Property GridHasRectangleInHeader() As Boolean Implements IControlSkin.GridHasRectangleInHeader
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property GridHeaderFontFillColor() As Color Implements IControlSkin.GridHeaderFontFillColor
        Get
            Return m_Colors.GridHeaderFontFillColor
        End Get
    End Property

    Public ReadOnly Property BarCheckedFillColor() As Color Implements IControlSkin.BarCheckedFillColor
        Get
            Return m_Colors.SkinBarCheckedBrushColor
        End Get
    End Property

    Public ReadOnly Property GridFontSizeReductionFactor() As Single Implements IControlSkin.GridFontSizeReductionFactor
        Get
            Return 1.0F
        End Get
    End Property

    Public ReadOnly Property InputControlRoundedCornerRadius() As Integer Implements IControlSkin.InputControlRoundedCornerRadius
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property GridAlternatingRowColor() As Color Implements IControlSkin.GridAlternatingRowColor
        Get
            Return Color.FromArgb(245, 248, 252)
        End Get
    End Property

    ''' <summary>
    ''' The caller's brush is handed back unchanged; the skin keeps no brush of its own here.
    ''' </summary>
    Public Function GridDrawTextFontBrush(ByVal isRowSelected As Boolean, ByVal fontFillBrush As Brush) As Brush Implements IControlSkin.GridDrawTextFontBrush
        Return fontFillBrush
    End Function

#End Region

#Region "IDisposable Support"
    ''' <summary>
    ''' Only the four fonts are released. disposedValue is set whatever disposing is, so only the
    ''' first call does any work.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                m_Font.Dispose()
                m_ActiveFont.Dispose()
                m_FocusFont.Dispose()
                m_GridCellFont.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' Disposes the fonts, then tells the garbage collector to skip finalization for this object.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
