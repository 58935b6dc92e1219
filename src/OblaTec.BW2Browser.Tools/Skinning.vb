Imports System.Collections.Generic
Imports System.Drawing
Imports System.Runtime.InteropServices

Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.IO 'Directory
Imports System.Windows.Forms

Imports OblaTec.BW2Browser.Forms 'Drawing, DrawDirection

''' <summary>
''' Renders skinned UI pieces onto a Drawing object passed in: image-framed boxes and cells, filled
''' and bordered cells, aligned and truncated text, lines and shaded borders. It relies on resources
''' prepared once per instance. Either constructor loads every .jpg and .png in a skins folder into
''' an image cache keyed by file name without extension, fills a brush cache from the application's
''' current style, and creates a regular and a bold font; the drawing methods then look these up by
''' name. Framed shapes are assembled through GetImage, which builds a key from a prefix, a piece
''' position and an effect, so skin files must follow that naming. Dispose releases the cached
''' images, brushes and fonts, after which the cache-based methods find nothing.
''' </summary>
Public Class Skinning
    ''' <summary>
    ''' Skin images keyed by file name without extension, for example "box_LeftTop" for
    ''' box_LeftTop.png; filled by the constructors and emptied by Dispose.
    ''' </summary>
    Private m_ImageCache As New Hashtable
    ''' <summary>
    ''' Brushes keyed by the five names set in the constructors: BoxBackground, CellBackground,
    ''' Font, Focus and Line.
    ''' </summary>
    Private m_BrushCache As New Hashtable
    ''' <summary>
    ''' Source of CurrentStyle for colours and font name and size; Dispose sets it to Nothing, so
    ''' DrawTextPosition with a Fontsize cannot run after disposal.
    ''' </summary>
    Private m_App As OblaTec.BW2Browser.Application
    ''' <summary>
    ''' Regular face used by most text methods and returned by GetCurrentFont.
    ''' </summary>
    Private m_Font As Font = Nothing
    ''' <summary>
    ''' Bold face, chosen only by the DrawTextColor overload that takes a FontStyle.
    ''' </summary>
    Private m_FontBold As Font = Nothing
    Private m_FilePath As String = ""

    ''' <summary>
    ''' The skins folder root comes from Portal.CurrentInstance, not from the Application argument,
    ''' while colours and fonts come from the argument's CurrentStyle.
    ''' </summary>
    Public Sub New(ByVal Application As OblaTec.BW2Browser.Application)
        m_App = Application
        m_FilePath = Portal.CurrentInstance.Application.DataPath & "skins\"

        ' A missing folder is not an error: the image cache stays empty and GetImage then returns
        ' Nothing for every key.
        If Directory.Exists(m_FilePath) Then
            
            Dim FilePaths() As String = Directory.GetFiles(m_FilePath)
            Dim iIdx As Integer
            For iIdx = 0 To FilePaths.GetUpperBound(0)
                Dim FileInfo As New FileInfo(FilePaths(iIdx))
                ' The extension test is an exact, case-sensitive string match, so a file ending in
                ' ".PNG" or ".jpeg" is skipped.
                If FileInfo.Extension = ".jpg" Or FileInfo.Extension = ".png" Then
                    ' Key is the name minus its extension: "tab_EdgeTop.png" becomes
                    ' "tab_EdgeTop". If a .jpg and a .png share a base name, the one GetFiles
                    ' lists later replaces the earlier entry.
                    m_ImageCache(FileInfo.Name.Substring(0, FileInfo.Name.Length - FileInfo.Extension.Length)) = System.Drawing.Image.FromFile(FileInfo.FullName)
                End If
            Next
        End If

        ' Style colours are read once here, so a later style change is not reflected until a new
        ' instance is built. This brush fills header boxes in DrawHeaderBox.
        m_BrushCache.Item("BoxBackground") = New SolidBrush(m_App.CurrentStyle.Colors.GetColor("Red"))
        ' Fixed RGB (220,229,244) fill used behind DrawCell's image frame, independent of the
        ' style.
        m_BrushCache.Item("CellBackground") = New SolidBrush(Color.FromArgb(220, 229, 244))
        ' Black brush that most text methods assign to Draw.FontBrush.
        m_BrushCache.Item("Font") = New SolidBrush(Color.Black)
        m_BrushCache.Item("Focus") = New SolidBrush(m_App.CurrentStyle.Colors.GetColor("Focus"))
        ' The Line brush is the starting fill in both ColorStyle DrawCell overloads.
        m_BrushCache.Item("Line") = New SolidBrush(m_App.CurrentStyle.Colors.GetColor("SelectedTitle"))

        ' Both fonts share the style's name and size and differ only in weight; Dispose disposes
        ' them, so callers must not keep GetCurrentFont's result past that point.
        m_Font = New Font(m_App.CurrentStyle.FontName, m_App.CurrentStyle.FontSize, FontStyle.Regular)
        m_FontBold = New Font(m_App.CurrentStyle.FontName, m_App.CurrentStyle.FontSize, FontStyle.Bold)
    End Sub


    ''' <summary>
    ''' Same setup as the other constructor, but it scans a subfolder; subPath is appended directly
    ''' after "skins\", so it needs no leading separator.
    ''' </summary>
    Public Sub New(ByVal Application As OblaTec.BW2Browser.Application, ByVal subPath As String)
        m_App = Application
        m_FilePath = Portal.CurrentInstance.Application.DataPath & "skins\" & subPath

        If Directory.Exists(m_FilePath) Then

            Dim FilePaths() As String = Directory.GetFiles(m_FilePath)
            Dim iIdx As Integer
            For iIdx = 0 To FilePaths.GetUpperBound(0)
                Dim FileInfo As New FileInfo(FilePaths(iIdx))
                If FileInfo.Extension = ".jpg" Or FileInfo.Extension = ".png" Then
                    m_ImageCache(FileInfo.Name.Substring(0, FileInfo.Name.Length - FileInfo.Extension.Length)) = System.Drawing.Image.FromFile(FileInfo.FullName)
                End If
            Next
        End If

        m_BrushCache.Item("BoxBackground") = New SolidBrush(m_App.CurrentStyle.Colors.GetColor("Red"))
        m_BrushCache.Item("CellBackground") = New SolidBrush(Color.FromArgb(220, 229, 244))
        m_BrushCache.Item("Font") = New SolidBrush(Color.Black)
        m_BrushCache.Item("Focus") = New SolidBrush(m_App.CurrentStyle.Colors.GetColor("Focus"))
        m_BrushCache.Item("Line") = New SolidBrush(m_App.CurrentStyle.Colors.GetColor("SelectedTitle"))

        m_Font = New Font(m_App.CurrentStyle.FontName, m_App.CurrentStyle.FontSize, FontStyle.Regular)
        m_FontBold = New Font(m_App.CurrentStyle.FontName, m_App.CurrentStyle.FontSize, FontStyle.Bold)
    End Sub
    ''' <summary>
    ''' Releases every cached image and brush and both fonts, empties the caches and drops the
    ''' Application reference. On Error Resume Next makes each failing statement skip to the next
    ''' one, so a bad entry does not stop the rest from being disposed.
    ''' </summary>
    Public Overridable Sub Dispose()

        On Error Resume Next
        If Not (m_ImageCache Is Nothing) Then
            Dim iter As IEnumerator = m_ImageCache.Keys.GetEnumerator
            While iter.MoveNext
                ' Clear runs only after the loop, because removing entries while enumerating Keys
                ' would invalidate the enumerator.
                CType(m_ImageCache.Item(iter.Current), Image).Dispose()
            End While
            m_ImageCache.Clear()
        End If

        If Not (m_BrushCache Is Nothing) Then
            Dim iter As IEnumerator = m_BrushCache.Keys.GetEnumerator
            While iter.MoveNext
                CType(m_BrushCache.Item(iter.Current), Brush).Dispose()
            End While
            m_BrushCache.Clear()
        End If

        ' Fonts are disposed without a Nothing check; any failure here is swallowed by On Error
        ' Resume Next as well.
        m_Font.Dispose()
        m_FontBold.Dispose()

        m_App = Nothing
    End Sub

#Region "Internal Functions"
    ' Get image depending on image shape and style effect
    Public Function GetImage(ByVal [Prefix] As String, ByVal Pos As Integer, ByVal EffectStyle As EffectStyle) As Image
        ' Builds the key Prefix, then a position suffix, then an optional "_" and effect name. A
        ' test (Pos Or Flag) = Flag holds only when Pos has no bits outside Flag, so a single
        ' ImageSnippet value picks its own suffix and Pos = 0 matches TopLeft first. Example:
        ' Prefix "btn", Pos = Top (2): 2 Or 1 = 3, 2 Or 4 = 6, 2 Or 64 = 66 and so on all differ,
        ' until 2 Or 2 = 2 gives "btn_EdgeTop". With MouseOver this becomes
        ' "btn_EdgeTop_MouseOver". Combined values such as AllLeft match no branch and add no
        ' suffix.
        Dim ImageName As String = [Prefix]

        If ((Pos Or ImageSnippet.TopLeft) = ImageSnippet.TopLeft) Then
            ImageName &= "_LeftTop"
         ElseIf ((Pos Or ImageSnippet.TopRight) = ImageSnippet.TopRight) Then
            ImageName &= "_RightTop"
         ElseIf ((Pos Or ImageSnippet.BottomLeft) = ImageSnippet.BottomLeft) Then
            ImageName &= "_LeftBottom"
         ElseIf ((Pos Or ImageSnippet.BottomRight) = ImageSnippet.BottomRight) Then
            ImageName &= "_RightBottom"
         ElseIf ((Pos Or ImageSnippet.CenterLeft) = ImageSnippet.CenterLeft) Then
            ImageName &= "_EdgeLeft"
         ElseIf ((Pos Or ImageSnippet.CenterRight) = ImageSnippet.CenterRight) Then
            ImageName &= "_EdgeRight"
         ElseIf ((Pos Or ImageSnippet.Top) = ImageSnippet.Top) Then
            ImageName &= "_EdgeTop"
         ElseIf ((Pos Or ImageSnippet.Bottom) = ImageSnippet.Bottom) Then
            ImageName &= "_EdgeBottom"
         ElseIf ((Pos Or ImageSnippet.Center) = ImageSnippet.Center) Then
            ImageName &= "_EdgeCenter"
        End If

        ' EffectStyle.None adds nothing, so the plain piece name is the resting look; other
        ' members append their enum name, for example "_Clicked".
        If EffectStyle <> EffectStyle.None Then
            ImageName &= "_" & EffectStyle.ToString
        End If

        ' A missing key falls back to the "empty" image. If no empty.jpg or empty.png was loaded,
        ' the Hashtable indexer yields Nothing and the caller's first Width access fails.
        If m_ImageCache.ContainsKey([ImageName]) Then
            Return DirectCast(m_ImageCache([ImageName]), Image)
        Else
            Return DirectCast(m_ImageCache("empty"), Image)
        End If
    End Function


    ' Get image depending on image shape and style effect
    Public Function GetImageSkinSize([Prefix] As String) As Size
        ' Adds the widths and heights of the eight border pieces of Prefix (corners and edges, not
        ' the centre) into one Size. Example: eight pieces of 4×4 give Size(32, 32). Every piece
        ' must be cached: unlike GetImage there is no "empty" fallback, and a missing key yields
        ' Nothing, whose Width access throws.
        Dim Height As Integer = 0
        Dim Width As Integer = 0
        Dim ImageName As String = [Prefix]

        ImageName &= "_LeftTop"
        Dim aImage As Image = CType(m_ImageCache(ImageName), Image)
        Width += aImage.Width
        Height += aImage.Height

        ImageName = [Prefix] & "_RightTop"
        aImage = CType(m_ImageCache(ImageName), Image)
        Width += aImage.Width
        Height += aImage.Height

        ImageName = [Prefix] & "_LeftBottom"
        aImage = CType(m_ImageCache(ImageName), Image)
        Width += aImage.Width
        Height += aImage.Height

        ImageName = [Prefix] & "_RightBottom"
        aImage = CType(m_ImageCache(ImageName), Image)
        Width += aImage.Width
        Height += aImage.Height

        ImageName = [Prefix] & "_EdgeLeft"
        aImage = CType(m_ImageCache(ImageName), Image)
        Width += aImage.Width
        Height += aImage.Height

        ImageName = [Prefix] & "_EdgeRight"
        aImage = CType(m_ImageCache(ImageName), Image)
        Width += aImage.Width
        Height += aImage.Height

        ImageName = [Prefix] & "_EdgeTop"
        aImage = CType(m_ImageCache(ImageName), Image)
        Width += aImage.Width
        Height += aImage.Height

        ImageName = [Prefix] & "_EdgeBottom"
        aImage = CType(m_ImageCache(ImageName), Image)
        Width += aImage.Width
        Height += aImage.Height

        Return New Size(Width, Height)
    End Function

    ''' <summary>
    ''' Returns MeasureString's width and height for the text in the given font on the caller's
    ''' Graphics.
    ''' </summary>
    Public Function GetTextSize(ByVal Draw As System.Drawing.Graphics, ByVal Text As String, ByVal font As Font) As SizeF
        Dim Width As Single = Draw.MeasureString(Text, font).Width
        Dim Height As Single = Draw.MeasureString(Text, font).Height
        Return New SizeF(Width, Height)
    End Function

    ''' <summary>
    ''' Same measurement, on the Graphics obtained from Draw.CreateGraphics().
    ''' </summary>
    Public Function GetTextSize(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal Text As String, ByVal font As Font) As SizeF
        Dim g As System.Drawing.Graphics = Draw.CreateGraphics()

        Dim Width As Single = g.MeasureString(Text, font).Width
        Dim Height As Single = g.MeasureString(Text, font).Height
        Return New SizeF(Width, Height)
    End Function

    ''' <summary>
    ''' Unlike the other overloads, this one changes Draw's state: it sets Draw.Font to m_Font and
    ''' Draw.FontBrush to the black brush, and both stay set after return. It then measures through
    ''' Draw.GetTextWidth and GetTextHeight.
    ''' </summary>
    Public Function GetTextSize(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal Text As String) As SizeF
        Draw.Font = m_Font
        Draw.FontBrush = DirectCast(m_BrushCache.Item("Font"), SolidBrush)
        Dim Width As Single = Draw.GetTextWidth(Text)
        Dim Height As Single = Draw.GetTextHeight(Text)
        Return New SizeF(Width, Height)
    End Function

    ''' <summary>
    ''' Reports one style even when several are set, checking Bold, then Italic, Strikeout and
    ''' Underline. A bold italic font yields Bold; a plain font yields Regular.
    ''' </summary>
    Public Function GetFontStyle(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing) As System.Drawing.FontStyle
        Dim font As Font = Draw.Font
        If font.Bold Then
            Return FontStyle.Bold
        ElseIf font.Italic Then
            Return FontStyle.Italic
        ElseIf font.Strikeout Then
            Return FontStyle.Strikeout
        ElseIf font.Underline Then
            Return FontStyle.Underline
        End If

        Return FontStyle.Regular
    End Function

    ''' <summary>
    ''' Returns the instance held by this object, so disposing it would break every later text
    ''' method that uses m_Font.
    ''' </summary>
    Public Function GetCurrentFont() As System.Drawing.Font
        Return m_Font
    End Function

#End Region

#Region "Header Box"
    ''' <summary>
    ''' Fills Rect with the BoxBackground brush and places the four corner images at their natural
    ''' size. It then stretches the edge images along the gaps between them and finally calls
    ''' Draw.DrawEdge over the whole Rect. Every piece comes from GetImage with Prefix and Style, so
    ''' a missing piece draws the "empty" image instead.
    ''' </summary>
    Public Sub DrawHeaderBox(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal [Prefix] As String, ByVal Rect As Rectangle, ByVal Style As EffectStyle)
        Draw.GetGraphics().FillRectangle(DirectCast(m_BrushCache.Item("BoxBackground"), SolidBrush), Rect)

        ' Shape corners
        Dim imgTopLeft As Image = GetImage([Prefix], ImageSnippet.TopLeft, Style)
        Dim imgTopRight As Image = GetImage([Prefix], ImageSnippet.TopRight, Style)
        Dim imgBottomLeft As Image = GetImage([Prefix], ImageSnippet.BottomLeft, Style)
        Dim imgBottomRight As Image = GetImage([Prefix], ImageSnippet.BottomRight, Style)
        ' Corners are anchored to Rect's edges: the right-hand ones start at Rect.Right minus
        ' their own width, the bottom ones at Rect.Bottom minus their height.
        Draw.GetGraphics().DrawImage(imgTopLeft, New Rectangle(Rect.X, Rect.Y, imgTopLeft.Width, imgTopLeft.Height))
        Draw.GetGraphics().DrawImage(imgTopRight, New Rectangle(Rect.Right - imgTopRight.Width, Rect.Y, imgTopRight.Width, imgTopRight.Height))
        Draw.GetGraphics().DrawImage(imgBottomLeft, New Rectangle(Rect.X, Rect.Bottom - imgBottomLeft.Height, imgBottomLeft.Width, imgBottomLeft.Height))
        Draw.GetGraphics().DrawImage(imgBottomRight, New Rectangle(Rect.Right - imgBottomRight.Width, Rect.Bottom - imgBottomRight.Height, imgBottomRight.Width, imgBottomRight.Height))

        ' Shape edges
        For iDraw As Integer = 0 To Rect.Height - imgTopLeft.Height - imgBottomLeft.Height - 1
            ' The edge is filled one pixel row at a time by stretching the edge image into a
            ' 1-pixel-high strip. Example: Rect.Height 40 with 8-pixel corners runs iDraw from 0
            ' to 23, covering rows Y+8 to Y+31. If the corners are taller than Rect, the upper
            ' bound is negative and nothing is drawn.
            Dim imgLeft As Image = GetImage([Prefix], ImageSnippet.CenterLeft, Style)
            Draw.GetGraphics().DrawImage(imgLeft, New Rectangle(Rect.X, Rect.Y + imgTopLeft.Height + iDraw, imgLeft.Width, 1))
        Next
        For iDraw As Integer = 0 To Rect.Height - imgTopRight.Height - imgBottomRight.Height - 1
            Dim imgRight As Image = GetImage([Prefix], ImageSnippet.CenterRight, Style)
            Draw.GetGraphics().DrawImage(imgRight, New Rectangle(Rect.Right - imgRight.Width, Rect.Y + imgTopRight.Height + iDraw, imgRight.Width, 1))
        Next

        ' Horizontal edges work the same way column by column, spanning the gap between the top
        ' corners, or the bottom corners below. Each column is a 1-pixel-wide stretch of the edge
        ' image.
        For iDraw As Integer = 0 To Rect.Width - imgTopLeft.Width - imgTopRight.Width - 1
            Dim imgTop As Image = GetImage([Prefix], ImageSnippet.Top, Style)
            Draw.GetGraphics().DrawImage(imgTop, New Rectangle(Rect.X + imgTopLeft.Width + iDraw, Rect.Y, 1, imgTop.Height))
        Next
        For iDraw As Integer = 0 To Rect.Width - imgBottomLeft.Width - imgBottomRight.Width - 1
            Dim imgBottom As Image = GetImage([Prefix], ImageSnippet.Bottom, Style)
            Draw.GetGraphics().DrawImage(imgBottom, New Rectangle(Rect.X + imgBottomLeft.Width + iDraw, Rect.Bottom - imgBottom.Height, 1, imgBottom.Height))
        Next

        ' DrawEdge receives Rect's origin and size together with True and 1; what it draws is
        ' decided inside Drawing.
        Draw.DrawEdge(New Point(Rect.X, Rect.Y), New Size(Rect.Width, Rect.Height), True, 1)
    End Sub
#End Region

#Region "Cell"
    ''' <summary>
    ''' Stretches the image cached under exactly Prefix (no suffix) into Rec, shifted one pixel
    ''' right and down and made one pixel narrower and shorter. It then outlines that same rectangle
    ''' in BorderColor. Example: Rec (10,10,50,20) gives rect (11,11,49,19), so the right and bottom
    ''' edges stay at 60 and 30. An unknown Prefix yields Nothing, and DrawImage throws.
    ''' </summary>
    Public Sub DrawCellSimple(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal [Prefix] As String, ByVal Rec As Rectangle, BorderColor As Color)
        Dim img As Image = DirectCast(m_ImageCache(Prefix), Image)
        Dim rect As New Rectangle(Rec.X + 1, Rec.Y + 1, Rec.Width - 1, Rec.Height - 1)
        Draw.GetGraphics().DrawImage(img, rect)

        Dim brush As New System.Drawing.Pen(BorderColor, 1)
        Draw.GetGraphics().DrawRectangle(brush, rect)
    End Sub

    ''' <summary>
    ''' Uses Rec unchanged. DrawRectangle puts the outline's right and bottom lines on Rec.Right and
    ''' Rec.Bottom, one pixel past the stretched image.
    ''' </summary>
    Public Sub DrawCellSimpleMonthWithImg(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal [Prefix] As String, ByVal Rec As Rectangle, BorderColor As Color)
        Dim img As Image = DirectCast(m_ImageCache(Prefix), Image)
        Dim rect As New Rectangle(Rec.X, Rec.Y, Rec.Width, Rec.Height)
        Draw.GetGraphics().DrawImage(img, rect)

        Dim brush As New System.Drawing.Pen(BorderColor, 1)
        Draw.GetGraphics().DrawRectangle(brush, rect)
    End Sub

    ''' <summary>
    ''' Delegates to DrawEmptyCellWithBorder; here Rec is passed last rather than first among the
    ''' geometry arguments.
    ''' </summary>
    Public Sub DrawCellSimpleMonth(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal BaseColor As Color, ByVal BorderColor As Color, ByVal Rec As Rectangle)
        DrawEmptyCellWithBorder(Draw, BaseColor, BorderColor, Rec)
    End Sub

    ''' <summary>
    ''' Draws no outline. The image is inset one pixel on each side (width minus 2) and starts two
    ''' pixels down with height minus 1. Example: Rec (0,0,40,20) gives (1,2,38,19), whose bottom
    ''' lies at 21.
    ''' </summary>
    Public Sub DrawCellSimpleNoBorder(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal [Prefix] As String, ByVal Rec As Rectangle)
        Dim img As Image = DirectCast(m_ImageCache(Prefix), Image)
        Dim rect As New Rectangle(Rec.X + 1, Rec.Y + 2, Rec.Width - 2, Rec.Height - 1)
        Draw.GetGraphics().DrawImage(img, rect)
    End Sub

    ''' <summary>
    ''' Same nine-piece frame as DrawHeaderBox, but filled with the CellBackground brush and without
    ''' the closing DrawEdge call.
    ''' </summary>
    Public Sub DrawCell(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal [Prefix] As String, ByVal Rect As Rectangle, ByVal Style As EffectStyle)
        Draw.GetGraphics().FillRectangle(DirectCast(m_BrushCache.Item("CellBackground"), SolidBrush), Rect)

        ' Shape corners
        Dim imgTopLeft As Image = GetImage([Prefix], ImageSnippet.TopLeft, Style)
        Dim imgTopRight As Image = GetImage([Prefix], ImageSnippet.TopRight, Style)
        Dim imgBottomLeft As Image = GetImage([Prefix], ImageSnippet.BottomLeft, Style)
        Dim imgBottomRight As Image = GetImage([Prefix], ImageSnippet.BottomRight, Style)
        Draw.GetGraphics().DrawImage(imgTopLeft, New Rectangle(Rect.X, Rect.Y, imgTopLeft.Width, imgTopLeft.Height))
        Draw.GetGraphics().DrawImage(imgTopRight, New Rectangle(Rect.Right - imgTopRight.Width, Rect.Y, imgTopRight.Width, imgTopRight.Height))
        Draw.GetGraphics().DrawImage(imgBottomLeft, New Rectangle(Rect.X, Rect.Bottom - imgBottomLeft.Height, imgBottomLeft.Width, imgBottomLeft.Height))
        Draw.GetGraphics().DrawImage(imgBottomRight, New Rectangle(Rect.Right - imgBottomRight.Width, Rect.Bottom - imgBottomRight.Height, imgBottomRight.Width, imgBottomRight.Height))

        ' Shape edges
        For iDraw As Integer = 0 To Rect.Height - imgTopLeft.Height - imgBottomLeft.Height - 1
            Dim imgLeft As Image = GetImage([Prefix], ImageSnippet.CenterLeft, Style)
            Draw.GetGraphics().DrawImage(imgLeft, New Rectangle(Rect.X, Rect.Y + imgTopLeft.Height + iDraw, imgLeft.Width, 1))
        Next
        For iDraw As Integer = 0 To Rect.Height - imgTopRight.Height - imgBottomRight.Height - 1
            Dim imgRight As Image = GetImage([Prefix], ImageSnippet.CenterRight, Style)
            Draw.GetGraphics().DrawImage(imgRight, New Rectangle(Rect.Right - imgRight.Width, Rect.Y + imgTopRight.Height + iDraw, imgRight.Width, 1))
        Next

        For iDraw As Integer = 0 To Rect.Width - imgTopLeft.Width - imgTopRight.Width - 1
            Dim imgTop As Image = GetImage([Prefix], ImageSnippet.Top, Style)
            Draw.GetGraphics().DrawImage(imgTop, New Rectangle(Rect.X + imgTopLeft.Width + iDraw, Rect.Y, 1, imgTop.Height))
        Next
        For iDraw As Integer = 0 To Rect.Width - imgBottomLeft.Width - imgBottomRight.Width - 1
            Dim imgBottom As Image = GetImage([Prefix], ImageSnippet.Bottom, Style)
            Draw.GetGraphics().DrawImage(imgBottom, New Rectangle(Rect.X + imgBottomLeft.Width + iDraw, Rect.Bottom - imgBottom.Height, 1, imgBottom.Height))
        Next
    End Sub

    Public Sub DrawCell(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal Rect As Rectangle, ByVal BgStyle As ColorStyle, ByVal BaseColor As Color, ByVal BlurColor As Color)
        ' Normal gives a solid BaseColor; each LinearGradient_ member gives a gradient across Rect
        ' from BlurColor to BaseColor in its direction. Every ColorStyle member has a case, so the
        ' Line brush remains only for a value outside the enum. The chosen brush stays assigned to
        ' Draw.Brush after the fill.
        Dim brush As Brush = DirectCast(m_BrushCache.Item("Line"), Brush)
        Select Case BgStyle
            Case ColorStyle.Normal
                brush = New SolidBrush(BaseColor)
            Case ColorStyle.LinearGradient_Vertical
                ' An empty Rect makes the LinearGradientBrush constructor throw, so gradient
                ' styles need a non-zero width and height.
                brush = New LinearGradientBrush(Rect, BlurColor, BaseColor, LinearGradientMode.Vertical)
            Case ColorStyle.LinearGradient_Horizontal
                brush = New LinearGradientBrush(Rect, BlurColor, BaseColor, LinearGradientMode.Horizontal)
            Case ColorStyle.LinearGradient_ForwardDiagonal
                brush = New LinearGradientBrush(Rect, BlurColor, BaseColor, LinearGradientMode.ForwardDiagonal)
            Case ColorStyle.LinearGradient_BackwardDiagonal
                brush = New LinearGradientBrush(Rect, BlurColor, BaseColor, LinearGradientMode.BackwardDiagonal)
        End Select

        Draw.Brush = brush
        Draw.FillRectangle(Rect)
    End Sub

    ''' <summary>
    ''' Chooses the brush the same way, but fills the fractional rectangle through the Graphics from
    ''' Draw.CreateGraphics() rather than through Draw.FillRectangle.
    ''' </summary>
    Public Sub DrawCell(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal Rect As RectangleF, ByVal BgStyle As ColorStyle, ByVal BaseColor As Color, ByVal BlurColor As Color)
        Dim brush As Brush = DirectCast(m_BrushCache.Item("Line"), Brush)
        Select Case BgStyle
            Case ColorStyle.Normal
                brush = New SolidBrush(BaseColor)
            Case ColorStyle.LinearGradient_Vertical
                brush = New LinearGradientBrush(Rect, BlurColor, BaseColor, LinearGradientMode.Vertical)
            Case ColorStyle.LinearGradient_Horizontal
                brush = New LinearGradientBrush(Rect, BlurColor, BaseColor, LinearGradientMode.Horizontal)
            Case ColorStyle.LinearGradient_ForwardDiagonal
                brush = New LinearGradientBrush(Rect, BlurColor, BaseColor, LinearGradientMode.ForwardDiagonal)
            Case ColorStyle.LinearGradient_BackwardDiagonal
                brush = New LinearGradientBrush(Rect, BlurColor, BaseColor, LinearGradientMode.BackwardDiagonal)
        End Select

        Draw.Brush = brush
        Draw.CreateGraphics().FillRectangle(Draw.Brush, Rect)
    End Sub

    ''' <summary>
    ''' Replaces Draw.Brush with a new solid brush and fills through Draw.GetGraphics(); no outline
    ''' is drawn.
    ''' </summary>
    Public Sub DrawEmptyCell(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal Color As Color, ByVal Rect As Rectangle)
        Draw.Brush = New SolidBrush(Color)
        Draw.GetGraphics().FillRectangle(Draw.Brush, Rect)
    End Sub

    ''' <summary>
    ''' Outlines Rect in its own fill colour and fills it. It then draws a BorderColor line down
    ''' Rect.Right through DrawLine, so only the right side shows a distinct border.
    ''' </summary>
    Public Sub DrawEmptyCellBlank(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal Color As Color, BorderColor As Color, ByVal Rect As Rectangle)
        Dim pen As New Pen(Color, 1)
        Draw.GetGraphics.DrawRectangle(pen, Rect)

        Draw.Brush = New SolidBrush(Color)
        Draw.FillRectangle(Rect)

        DrawLine(Draw, BorderColor, New Point(Rect.Right, Rect.Y), New Point(Rect.Right, Rect.Bottom), BorderStyle.SingleLine, 1)

    End Sub

    ''' <summary>
    ''' Fills Rect with a DarkUpwardDiagonal hatch of FillColor on white, then outlines it in
    ''' BorderColor; the outline comes after the fill so it stays on top.
    ''' </summary>
    Public Sub DrawProcessingCell(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal FillColor As Color, BorderColor As Color, ByVal Rect As Rectangle)
        Dim hatchBrush As Drawing2D.HatchBrush = Nothing

        hatchBrush = New HatchBrush(HatchStyle.DarkUpwardDiagonal, FillColor, Color.White)


        Draw.Brush = hatchBrush
        Draw.FillRectangle(Rect)

        Dim pen As New Pen(BorderColor, 1)
        Draw.GetGraphics.DrawRectangle(pen, Rect)

    End Sub

    ''' <summary>
    ''' Fill first, outline second, so the fill cannot cover the border.
    ''' </summary>
    Public Sub DrawEmptyCellWithBorder(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal BaseColor As Color, ByVal BorderColor As Color, ByVal Rect As Rectangle)
        Dim pen As New Pen(BorderColor, 1)
        Draw.Brush = New SolidBrush(BaseColor)
        Draw.FillRectangle(Rect)
        Draw.GetGraphics.DrawRectangle(pen, Rect)
    End Sub

    ''' <summary>
    ''' The icon is drawn one pixel below the requested y.
    ''' </summary>
    Public Sub DrawIcon(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal x As Integer, ByVal y As Integer, ByVal IconImg As Icon)
        Draw.DrawPicture(New Point(x, y + 1), IconImg)
    End Sub

    ''' <summary>
    ''' Lays text inside Rect with 2 pixels of padding on every side, using m_Font and the black
    ''' brush. Center and Right move the text box's left edge and shrink its width by the same
    ''' offset. Left and any other value use the whole client area.
    ''' </summary>
    Public Sub DrawText(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal Rect As Rectangle, ByVal Text As String, ByVal Alignment As OblaTec.BW2Browser.Controls.TextAlignment, ByVal Cutter As TextCutter)
        Draw.Font = m_Font
        Dim txtWidth As Integer = Draw.GetTextWidth(Text)

        Dim Padding As Integer = 2
        Dim ClientLeft As Integer = Rect.Left + Padding
        Dim ClientTop As Integer = Rect.Top + Padding
        Dim ClientWidth As Integer = Rect.Width - (2 * Padding)
        Dim ClientHeight As Integer = Rect.Height - (2 * Padding)
        Dim txtRect As New Rectangle(ClientLeft, ClientTop, ClientWidth, ClientHeight)

        Select Case Alignment
            Case Controls.TextAlignment.Center
                ' The offset is clamped at 0, so text wider than the area starts at the left.
                ' Example: Rect.Width 100 gives ClientWidth 96; a 40-pixel text centres at offset
                ' 28 and right-aligns at offset 56. CInt rounds a .5 result to the even integer.
                Dim OffsetX As Integer = Math.Max(CInt((ClientWidth - txtWidth) / 2), 0)
                txtRect = New Rectangle(ClientLeft + OffsetX, ClientTop, ClientWidth - OffsetX, ClientHeight)
            Case Controls.TextAlignment.Right
                Dim OffsetX As Integer = Math.Max(ClientWidth - txtWidth, 0)
                txtRect = New Rectangle(ClientLeft + OffsetX, ClientTop, ClientWidth - OffsetX, ClientHeight)
        End Select

        ' Only TextCutter.Points truncates, and only when the text is at least as wide as the
        ' client area. The number of characters that fit in ClientWidth within one font height is
        ' taken first, and "..." is appended afterwards.
        If txtWidth >= ClientWidth Then
            Select Case Cutter
                Case TextCutter.Points
                    Text = Text.Substring(0, Draw.GetStringCharactersFitted(Text, New SizeF(ClientWidth, Draw.Font.Height), New StringFormat(StringFormatFlags.NoWrap)))
                    Text &= "..."
            End Select
        End If

        Draw.FontBrush = DirectCast(m_BrushCache.Item("Font"), SolidBrush)
        Draw.DrawString(txtRect, Text)
    End Sub

    ''' <summary>
    ''' Like DrawText, but truncation happens whenever the text is at least as wide as the client
    ''' area, whatever Cutter holds, and the return value tells whether it happened. Text is drawn
    ''' at the text box's top-left point only, not into a bounding rectangle.
    ''' </summary>
    Public Function Pivot_DrawText(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal Rect As Rectangle, ByVal Text As String, ByVal Alignment As OblaTec.BW2Browser.Controls.TextAlignment, ByVal Cutter As TextCutter) As Boolean

        Dim isCutted As Boolean = False
        Draw.Font = m_Font
        Dim txtWidth As Integer = Draw.GetTextWidth(Text)

        Dim Padding As Integer = 2
        Dim ClientLeft As Integer = Rect.Left + Padding
        Dim ClientTop As Integer = Rect.Top + Padding
        Dim ClientWidth As Integer = Rect.Width - (2 * Padding)
        Dim ClientHeight As Integer = Rect.Height - (2 * Padding)
        Dim txtRect As New Rectangle(ClientLeft, ClientTop, ClientWidth, ClientHeight)

        Select Case Alignment
            Case Controls.TextAlignment.Center
                Dim OffsetX As Integer = Math.Max(CInt((ClientWidth - txtWidth) / 2), 0)
                txtRect = New Rectangle(ClientLeft + OffsetX, ClientTop, ClientWidth - OffsetX, ClientHeight)
            Case Controls.TextAlignment.Right
                ' Right alignment counts one extra pixel of width. This moves the text one pixel
                ' left and also feeds the truncation test below. Example: ClientWidth 96 and a
                ' 95-pixel text give txtWidth 96, offset 0, and truncation.
                txtWidth = txtWidth + 1
                Dim OffsetX As Integer = Math.Max(ClientWidth - txtWidth, 0)
                txtRect = New Rectangle(ClientLeft + OffsetX, ClientTop, ClientWidth - OffsetX, ClientHeight)
        End Select

        If txtWidth >= ClientWidth Then
            ' 12 pixels are held back from the fit so the appended "..." has room. Leading and
            ' trailing spaces of the fitted part are trimmed first. Example: ClientWidth 96 fits
            ' characters into 84 pixels.
            Text = Text.Substring(0, Draw.GetStringCharactersFitted(Text, New SizeF(ClientWidth - 12, Draw.Font.Height), New StringFormat(StringFormatFlags.NoWrap)))
            Text = Text.Trim & "..."
            isCutted = True
        End If

        Draw.FontBrush = DirectCast(m_BrushCache.Item("Font"), SolidBrush)
        Draw.DrawString(txtRect.X, txtRect.Y, Text)

        Return isCutted

    End Function

    ''' <summary>
    ''' Builds a new Font from the style's font name, with the given size and style, on every call,
    ''' and leaves it assigned to Draw.Font. Text is drawn into the rectangle at Point with Size,
    ''' with no padding, alignment or truncation.
    ''' </summary>
    Public Sub DrawTextPosition(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal Point As Point, ByVal Size As Size, ByVal Text As String, Fontsize As Integer, Fontstyle As FontStyle)
        Draw.Font = New Font(m_App.CurrentStyle.FontName, Fontsize, Fontstyle)

        Dim txtWidth As Integer = CInt(Draw.GetTextWidth(Text))

        Dim ClientLeft As Integer = Point.X
        Dim ClientTop As Integer = Point.Y
        Dim ClientWidth As Integer = Size.Width
        Dim ClientHeight As Integer = Size.Height

        Dim txtRect As New Rectangle(ClientLeft, ClientTop, ClientWidth, ClientHeight)

        Draw.FontBrush = DirectCast(m_BrushCache.Item("Font"), SolidBrush)
        Draw.DrawString(txtRect, Text)
    End Sub
    ''' <summary>
    ''' Draws at a fractional point on the Graphics from Draw.CreateGraphics(); Draw.Font and
    ''' Draw.FontBrush are still updated, so later Draw calls inherit them.
    ''' </summary>
    Public Sub DrawTextPosition(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal Point As PointF, ByVal Text As String, Font As Font)
        Draw.Font = Font

        Draw.FontBrush = DirectCast(m_BrushCache.Item("Font"), SolidBrush)
        Draw.CreateGraphics().DrawString(Text, Font, Draw.FontBrush, Point)
    End Sub
    ''' <summary>
    ''' Same as the overload above, but with m_Font.
    ''' </summary>
    Public Sub DrawTextPosition(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal Point As PointF, ByVal Text As String)
        Draw.Font = m_Font

        Draw.FontBrush = DirectCast(m_BrushCache.Item("Font"), SolidBrush)
        Draw.CreateGraphics().DrawString(Text, Draw.Font, Draw.FontBrush, Point)
    End Sub
    ''' <summary>
    ''' Same padding and alignment as the first DrawText, but with no truncation step; text is drawn
    ''' with m_Font.
    ''' </summary>
    Public Sub DrawText(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal Rect As Rectangle, ByVal Text As String, ByVal Alignment As OblaTec.BW2Browser.Controls.TextAlignment, ByVal Cutter As TextCutter, ByVal FontSize As Integer)
        Draw.Font = m_Font
        Dim txtWidth As Integer = Draw.GetTextWidth(Text)

        Dim Padding As Integer = 2
        Dim ClientLeft As Integer = Rect.Left + Padding
        Dim ClientTop As Integer = Rect.Top + Padding
        Dim ClientWidth As Integer = Rect.Width - (2 * Padding)
        Dim ClientHeight As Integer = Rect.Height - (2 * Padding)
        Dim txtRect As New Rectangle(ClientLeft, ClientTop, ClientWidth, ClientHeight)

        Select Case Alignment
            Case Controls.TextAlignment.Center
                Dim OffsetX As Integer = Math.Max(CInt((ClientWidth - txtWidth) / 2), 0)
                txtRect = New Rectangle(ClientLeft + OffsetX, ClientTop, ClientWidth - OffsetX, ClientHeight)
            Case Controls.TextAlignment.Right
                Dim OffsetX As Integer = Math.Max(ClientWidth - txtWidth, 0)
                txtRect = New Rectangle(ClientLeft + OffsetX, ClientTop, ClientWidth - OffsetX, ClientHeight)
        End Select

        Draw.FontBrush = DirectCast(m_BrushCache.Item("Font"), SolidBrush)
        Draw.DrawString(txtRect, Text)
    End Sub

    ''' <summary>
    ''' Text is padded and aligned as in DrawText, but uses a fresh brush of TextColor and is drawn
    ''' from the box's top-left point within txtRect, with no truncation. For Right alignment the
    ''' box is widened 4 pixels past the client area. Example: ClientWidth 96 and a 40-pixel text
    ''' give offset 56 and a box width of 96 − 56 + 4 = 44.
    ''' </summary>
    Public Sub DrawTextColor(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal Rect As Rectangle, ByVal TextColor As Color, ByVal Text As String, ByVal Alignment As OblaTec.BW2Browser.Controls.TextAlignment, ByVal Cutter As TextCutter, ByVal FontSize As Integer)
        Draw.Font = m_Font
        Dim txtWidth As Integer = Draw.GetTextWidth(Text)

        Dim Padding As Integer = 2
        Dim ClientLeft As Integer = Rect.Left + Padding
        Dim ClientTop As Integer = Rect.Top + Padding
        Dim ClientWidth As Integer = Rect.Width - (2 * Padding)
        Dim ClientHeight As Integer = Rect.Height - (2 * Padding)
        Dim txtRect As New Rectangle(ClientLeft, ClientTop, ClientWidth, ClientHeight)
        Dim txtPoint As Point

        Select Case Alignment
            Case Controls.TextAlignment.Center
                Dim OffsetX As Integer = Math.Max(CInt((ClientWidth - txtWidth) / 2), 0)
                txtRect = New Rectangle(ClientLeft + OffsetX, ClientTop, ClientWidth - OffsetX, ClientHeight)
            Case Controls.TextAlignment.Right
                Dim OffsetX As Integer = Math.Max(ClientWidth - txtWidth, 0)
                txtRect = New Rectangle(ClientLeft + OffsetX, ClientTop, ClientWidth - OffsetX + 4, ClientHeight)
        End Select

        txtPoint = New Point(txtRect.X, txtRect.Y)
        Draw.FontBrush = New SolidBrush(TextColor)
        Draw.DrawString(txtPoint, Text, txtRect)
    End Sub

    ''' <summary>
    ''' Same layout as the overload above, with the font chosen from FontStyle.
    ''' </summary>
    Public Sub DrawTextColor(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal Rect As Rectangle, ByVal TextColor As Color, ByVal Text As String, ByVal Alignment As OblaTec.BW2Browser.Controls.TextAlignment, ByVal Cutter As TextCutter, ByVal FontSize As Integer, FontStyle As System.Drawing.FontStyle)

        ' Only an exact FontStyle.Bold selects m_FontBold; any other value, including Bold
        ' combined with Italic, uses the regular m_Font.
        If (FontStyle = System.Drawing.FontStyle.Bold) Then
            Draw.Font = m_FontBold
        Else
            Draw.Font = m_Font
        End If
        
        Dim txtWidth As Integer = Draw.GetTextWidth(Text)

        Dim Padding As Integer = 2
        Dim ClientLeft As Integer = Rect.Left + Padding
        Dim ClientTop As Integer = Rect.Top + Padding
        Dim ClientWidth As Integer = Rect.Width - (2 * Padding)
        Dim ClientHeight As Integer = Rect.Height - (2 * Padding)
        Dim txtRect As New Rectangle(ClientLeft, ClientTop, ClientWidth, ClientHeight)
        Dim txtPoint As Point

        Select Case Alignment
            Case Controls.TextAlignment.Center
                Dim OffsetX As Integer = Math.Max(CInt((ClientWidth - txtWidth) / 2), 0)
                txtRect = New Rectangle(ClientLeft + OffsetX, ClientTop, ClientWidth - OffsetX, ClientHeight)
            Case Controls.TextAlignment.Right
                Dim OffsetX As Integer = Math.Max(ClientWidth - txtWidth, 0)
                txtRect = New Rectangle(ClientLeft + OffsetX, ClientTop, ClientWidth - OffsetX + 4, ClientHeight)
        End Select

        txtPoint = New Point(txtRect.X, txtRect.Y)
        Draw.FontBrush = New SolidBrush(TextColor)
        Draw.DrawString(txtPoint, Text, txtRect)
    End Sub

    ''' <summary>
    ''' Draws text in the part of Rect below the first two cell heights, and only when the measured
    ''' text height fits there. ClipArea arrives by value, so the shifts made to it below stay
    ''' local.
    ''' </summary>
    Public Sub DrawHolidayTextColor(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal Rect As Rectangle, ByVal TextColor As Color, ByVal Text As String, ByVal HeightCell As Integer, ByVal FontSize As Integer, ByVal ClipArea As Rectangle)
        Draw.Font = m_Font
        Dim txtSize As SizeF = Draw.GetGraphics().MeasureString(Text, Draw.Font)
        Dim txtGraphicsWidth As Integer = txtSize.Width
        Dim txtGraphicsHeight As Integer = txtSize.Height
        Dim Padding As Integer = 2
        Dim txtRect As New Rectangle(Rect.X, Rect.Y + (2 * HeightCell), Rect.Width, Rect.Height - (2 * HeightCell))
        Dim ClientWidth As Integer = txtRect.Width - (2 * Padding)
        ' The text box starts 2×HeightCell below Rect.Top and is shorter by the same amount.
        ' Example: Rect (0,100,80,200) with HeightCell 20 gives txtRect (0,140,80,160).
        If (txtGraphicsHeight <= txtRect.Height) Then
            Draw.FontBrush = New SolidBrush(TextColor)
            Dim startPoint As Point = New Point(txtRect.X, txtRect.Y)
            ' The clip is moved down by 2×HeightCell and tested against the text box's top-left
            ' point; Contains includes the top and left edges but not the right and bottom ones.
            ClipArea.Y = ClipArea.Y + (2 * HeightCell)
            If (ClipArea.Contains(startPoint) = False) Then
                ' When the point is outside, the clip is moved back, the start point drops to
                ' 2×HeightCell below the clip's top, and the text box loses another 2×HeightCell
                ' of height. Example, with the txtRect above and ClipArea (0,120,80,10): the
                ' shifted clip covers Y 160–169 and misses (0,140). The new start (0,160) lies
                ' inside the shortened box (Y 140–259), so text is drawn there.
                ClipArea.Y = ClipArea.Y - (2 * HeightCell)
                startPoint = New Point(txtRect.X, ClipArea.Y + (2 * HeightCell))
                txtRect.Height = txtRect.Height - (2 * HeightCell)
                If (txtRect.Contains(startPoint) = True) Then
                    Draw.DrawString(startPoint, Text, txtRect)
                    Return
                End If
            Else
                ' The start point lay inside the shifted clip, so text is drawn at the box's own
                ' top-left. Example: ClipArea (0,0,80,120), shifted to Y 40–159, contains (0,140).
                Draw.DrawString(startPoint, Text, txtRect)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Maps BorderStyle to a pen dash pattern. DoubleLine, NoLine, Image, None and Column keep the
    ''' pen's default solid pattern, so they still draw a solid line. Flat caps end each dash
    ''' squarely. The line goes on the Graphics from Draw.CreateGraphics().
    ''' </summary>
    Public Sub DrawLine(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal Color As Color, ByVal StartPoint As Point, ByVal EndPoint As Point, ByVal Style As BorderStyle, ByVal Width As Integer)
        Dim canvas As Graphics = Draw.CreateGraphics()
        Dim pen As New Pen(Color, Width)

        pen.DashCap = DashCap.Flat

        Select Case Style
            Case BorderStyle.DahsedLine
                pen.DashStyle = DashStyle.Dash
            Case BorderStyle.DashedDotLine
                pen.DashStyle = DashStyle.DashDot
            Case BorderStyle.DotLine
                pen.DashStyle = DashStyle.Dot
            Case BorderStyle.SingleLine
                pen.DashStyle = DashStyle.Solid
        End Select

        canvas.DrawLine(pen, StartPoint.X, StartPoint.Y, EndPoint.X, EndPoint.Y)
    End Sub
    ''' <summary>
    ''' Same pen rules, but draws with fractional coordinates through Draw.GetGraphics().
    ''' </summary>
    Public Sub DrawLine(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal Color As Color, ByVal StartPoint As PointF, ByVal EndPoint As PointF, ByVal Style As BorderStyle, ByVal Width As Integer)
        Dim canvas As Graphics = Draw.GetGraphics()
        Dim pen As New Pen(Color, Width)

        pen.DashCap = DashCap.Flat

        Select Case Style
            Case BorderStyle.DahsedLine
                pen.DashStyle = DashStyle.Dash
            Case BorderStyle.DashedDotLine
                pen.DashStyle = DashStyle.DashDot
            Case BorderStyle.DotLine
                pen.DashStyle = DashStyle.Dot
            Case BorderStyle.SingleLine
                pen.DashStyle = DashStyle.Solid
        End Select

        canvas.DrawLine(pen, StartPoint.X, StartPoint.Y, EndPoint.X, EndPoint.Y)
    End Sub

    ''' <summary>
    ''' Calculate the rectangle for displaying the passed string.
    ''' </summary>
    ''' <param name="graphics">Graphics object used to calculate the size of the passed text.</param>
    ''' <param name="Text">Text to calculate the rect for.</param>
    Function GetTextRectSize(ByVal graphics As Graphics, ByVal Text As String, ByVal font As Font) As SizeF

        ' The width is padded by Margin on both sides; with Margin at 0 the result equals
        ' MeasureString's size.
        Dim Margin As Integer = 0

        Dim d As System.Drawing.SizeF = graphics.MeasureString(Text, font)
        d.Width = d.Width + (Margin * 2)
        Return d
    End Function

    ''' <summary>
    ''' Fills a triangle within rect, oriented by dir, through Draw.FillTriangle; the new brush
    ''' stays on Draw.Brush.
    ''' </summary>
    Public Sub DrawTriangle(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal rect As Rectangle, ByVal backColor As Color, ByVal dir As OblaTec.BW2Browser.Forms.DrawDirection)
        Draw.Brush = New SolidBrush(backColor)
        Draw.FillTriangle(rect, dir)
    End Sub

#End Region

#Region "Pivot Cell"
    ''' <summary>
    ''' Holds shared layout sizes and colours for pivot drawing. The colour and ratio members are
    ''' Shared fields, not constants, so assigning one changes it for every user in the process.
    ''' </summary>
    Public Class PivotControl
        Public Const CELL_HEIGHT As Integer = 18
        Public Const CELL_WIDTH As Integer = 70
        Public Const CELL_MAX_WIDTH As Integer = 300
        Public Const ROW_PADDING_LEFT As Integer = 18
        Public Const COLUMN_PADDING_LEFT As Integer = 70
        Public Const CELL_MINIMUM_WIDTH As Integer = 30
        Public Shared CELL_COLOR As Color = Color.FromArgb(245, 240, 175)
        Public Shared ROW_OUTER_COLOR As Color = Color.Goldenrod
        Public Shared ROW_INNER_COLOR As Color = Color.Khaki
        Public Shared COLUMN_OUTER_COLOR As Color = Color.Orange
        Public Shared COLUMN_INNER_COLOR As Color = Color.LightGoldenrodYellow
        Public Shared CELL_BORDER_COLOR As Color = Color.FromArgb(181, 185, 169)
        Public Shared HEADER_BORDER_COLOR As Color = Color.FromArgb(130, 160, 186)
        Public Shared EXPANDED_BORDER_COLOR As Color = Color.FromArgb(128, 128, 128)
        Public Shared FIELD_COLOR As Color = Color.FromArgb(130, 160, 186)
        Public Shared DATA_FIELD_COLOR As Color = Color.FromArgb(220, 235, 255)
        Public Shared DEFAULT_COLOR_MIXING_RATIO As Byte = 128
    End Class

    ''' <summary>
    ''' Draws through Draw.DrawLine with a temporary pen built from Color, Width and Style. It
    ''' restores Draw's previous pen afterwards so later Draw calls keep their own pen. The dash
    ''' mapping matches DrawLine.
    ''' </summary>
    Public Sub PivotDrawLine(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal Color As Color, ByVal StartPoint As Point, ByVal EndPoint As Point, ByVal Style As BorderStyle, ByVal Width As Integer)
        Dim canvas As Graphics = Draw.CreateGraphics()
        Dim linePen As New Pen(Color, Width)

        linePen.DashCap = DashCap.Flat

        Dim oldPen As Pen

        Select Case Style
            Case BorderStyle.DahsedLine
                linePen.DashStyle = DashStyle.Dash
            Case BorderStyle.DashedDotLine
                linePen.DashStyle = DashStyle.DashDot
            Case BorderStyle.DotLine
                linePen.DashStyle = DashStyle.Dot
            Case BorderStyle.SingleLine
                linePen.DashStyle = DashStyle.Solid
        End Select

        oldPen = Draw.Pen
        Draw.Pen = linePen
        Draw.DrawLine(StartPoint.X, StartPoint.Y, EndPoint.X, EndPoint.Y)
        Draw.Pen = oldPen
    End Sub

    ''' <summary>
    ''' Fills rect, then draws its top and left borders only, leaving right and bottom open.
    ''' </summary>
    Public Sub DrawTopCell(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal rect As Rectangle, ByVal BorderColor As Color, ByVal backColor As Color)
        DrawEmptyCell(Draw, backColor, rect)

        PivotDrawLine(Draw, BorderColor, New Point(rect.X, rect.Y), New Point(rect.Right, rect.Y), BorderStyle.SingleLine, 1)
        PivotDrawLine(Draw, BorderColor, New Point(rect.X, rect.Y), New Point(rect.X, rect.Bottom), BorderStyle.SingleLine, 1)
    End Sub

    ''' <summary>
    ''' Draws bottom, left and right borders; the top stays open.
    ''' </summary>
    Public Sub DrawBottomCell(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal rect As Rectangle, ByVal BorderColor As Color, ByVal backColor As Color)
        DrawEmptyCell(Draw, backColor, rect)

        PivotDrawLine(Draw, BorderColor, New Point(rect.X, rect.Bottom), New Point(rect.Right, rect.Bottom), BorderStyle.SingleLine, 1)
        PivotDrawLine(Draw, BorderColor, New Point(rect.X, rect.Y), New Point(rect.X, rect.Bottom), BorderStyle.SingleLine, 1)
        PivotDrawLine(Draw, BorderColor, New Point(rect.Right, rect.Y), New Point(rect.Right, rect.Bottom), BorderStyle.SingleLine, 1)
    End Sub

    ''' <summary>
    ''' Draws left and top borders, the same pair as DrawTopCell in the other order.
    ''' </summary>
    Public Sub DrawLeftCell(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal rect As Rectangle, ByVal BorderColor As Color, ByVal backColor As Color)
        DrawEmptyCell(Draw, backColor, rect)

        PivotDrawLine(Draw, BorderColor, New Point(rect.X, rect.Y), New Point(rect.X, rect.Bottom), BorderStyle.SingleLine, 1)
        PivotDrawLine(Draw, BorderColor, New Point(rect.X, rect.Y), New Point(rect.Right, rect.Y), BorderStyle.SingleLine, 1)
    End Sub

    ''' <summary>
    ''' Draws right, top and bottom borders; the left stays open.
    ''' </summary>
    Public Sub DrawRightCell(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal rect As Rectangle, ByVal BorderColor As Color, ByVal backColor As Color)
        DrawEmptyCell(Draw, backColor, rect)

        PivotDrawLine(Draw, BorderColor, New Point(rect.Right, rect.Y), New Point(rect.Right, rect.Bottom), BorderStyle.SingleLine, 1)
        PivotDrawLine(Draw, BorderColor, New Point(rect.X, rect.Y), New Point(rect.Right, rect.Y), BorderStyle.SingleLine, 1)
        PivotDrawLine(Draw, BorderColor, New Point(rect.X, rect.Bottom), New Point(rect.Right, rect.Bottom), BorderStyle.SingleLine, 1)
            
    End Sub

    ''' <summary>
    ''' Vertical orientation draws the left and right sides; any other value draws top and bottom.
    ''' </summary>
    Public Sub DrawCenterCell(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal rect As Rectangle, ByVal BorderColor As Color, ByVal backColor As Color, orient As Orientation)

        DrawEmptyCell(Draw, backColor, rect)

        If orient = Orientation.Vertical Then
            PivotDrawLine(Draw, BorderColor, New Point(rect.X, rect.Y), New Point(rect.X, rect.Bottom), BorderStyle.SingleLine, 1)
            PivotDrawLine(Draw, BorderColor, New Point(rect.Right, rect.Y), New Point(rect.Right, rect.Bottom), BorderStyle.SingleLine, 1)
        Else
            PivotDrawLine(Draw, BorderColor, New Point(rect.X, rect.Y), New Point(rect.Right, rect.Y), BorderStyle.SingleLine, 1)
            PivotDrawLine(Draw, BorderColor, New Point(rect.X, rect.Bottom), New Point(rect.Right, rect.Bottom), BorderStyle.SingleLine, 1)
        End If
    End Sub

    ''' <summary>
    ''' Draws the line in one colour, then a companion line one pixel away in the other colour; Low
    ''' swaps which of MainColor and ShadowColor is the main line. Position picks the offset. 1
    ''' moves right and trims both ends of a downward line; 2 moves down and trims both ends of a
    ''' rightward line; 3 shifts the whole line right and up; 4 moves down with the start one pixel
    ''' in. Any other Position draws only the main line.
    ''' </summary>
    Public Sub DrawLineShadow(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal MainColor As Color, ByVal ShadowColor As Color, ByVal StartPoint As Point, ByVal EndPoint As Point, ByVal Low As Boolean, ByVal Position As Integer)
        Dim canvas As Graphics = Draw.CreateGraphics()
        Dim backColor As Color
        Dim lineColor As Color

        If Low = False Then
            lineColor = MainColor
            backColor = ShadowColor
        Else
            lineColor = ShadowColor
            backColor = MainColor
        End If

        Dim pen As New Pen(lineColor)
        canvas.DrawLine(pen, StartPoint.X, StartPoint.Y, EndPoint.X, EndPoint.Y)
        pen.Dispose()

        pen = New Pen(backColor)
        Select Case Position
            Case 1
                canvas.DrawLine(pen, StartPoint.X + 1, StartPoint.Y + 1, EndPoint.X + 1, EndPoint.Y - 1)
            Case 2
                canvas.DrawLine(pen, StartPoint.X + 1, StartPoint.Y + 1, EndPoint.X - 1, EndPoint.Y + 1)
            Case 3
                canvas.DrawLine(pen, StartPoint.X + 1, StartPoint.Y - 1, EndPoint.X + 1, EndPoint.Y - 1)
            Case 4
                canvas.DrawLine(pen, StartPoint.X + 1, StartPoint.Y + 1, EndPoint.X, EndPoint.Y + 1)
        End Select

        pen.Dispose()
    End Sub

    ''' <summary>
    ''' Outlines Rectangle through Draw.DrawRectangle with a temporary dashed or solid pen, then
    ''' restores Draw's previous pen, as PivotDrawLine does.
    ''' </summary>
    Public Sub DrawRectangleBorder(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal Color As Color, ByVal Rectangle As Rectangle, ByVal Style As BorderStyle, ByVal Width As Integer)
        Dim canvas As Graphics = Draw.CreateGraphics()
        Dim backPen As New Pen(Color, Width)

        backPen.DashCap = DashCap.Flat

        Select Case Style
            Case BorderStyle.DahsedLine
                backPen.DashStyle = DashStyle.Dash
            Case BorderStyle.DashedDotLine
                backPen.DashStyle = DashStyle.DashDot
            Case BorderStyle.DotLine
                backPen.DashStyle = DashStyle.Dot
            Case BorderStyle.SingleLine
                backPen.DashStyle = DashStyle.Solid
        End Select

        Dim oldPen As Pen = Draw.Pen

        Draw.Pen = backPen
        Draw.DrawRectangle(Rectangle)
        Draw.Pen = oldPen

    End Sub

    ''' <summary>
    ''' Bevels Rect with four DrawLineShadow calls. Each side ends iMargin (2) pixels short of
    ''' Rect's right and bottom, drawn in the dark shade with a light companion line placed by its
    ''' Position. Example: BaseColor (100,200,40) gives light (120,240,48) through factor 1.2 and
    ''' dark (65,130,26) through 0.65.
    ''' </summary>
    Public Sub DrawCellBorder(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal Rect As Rectangle, ByVal BaseColor As Color)
        Dim MainColor As Color = BaseColor
        Dim ColorLightShadow As Color = Darken(MainColor, 1.2)
        Dim ColorDarkShadow As Color = Darken(MainColor, 0.65)
        Dim iMargin As Integer = 2

        DrawLineShadow(Draw, ColorDarkShadow, ColorLightShadow, New Point(Rect.X, Rect.Top), New Point(Rect.X + Rect.Width - iMargin, Rect.Top), False, 2)
        DrawLineShadow(Draw, ColorDarkShadow, ColorLightShadow, New Point(Rect.X, Rect.Top), New Point(Rect.X, Rect.Top + Rect.Height - iMargin), False, 1)
        DrawLineShadow(Draw, ColorDarkShadow, ColorLightShadow, New Point(Rect.X + Rect.Width - iMargin, Rect.Top), New Point(Rect.X + Rect.Width - iMargin, Rect.Top + Rect.Height - iMargin), False, 3)
        DrawLineShadow(Draw, ColorDarkShadow, ColorLightShadow, New Point(Rect.X, Rect.Top + Rect.Height - iMargin), New Point(Rect.X + Rect.Width - iMargin, Rect.Top + Rect.Height - iMargin), False, 4)
    End Sub

    ''' <summary>
    ''' Scales R, G and B by Multiplicator, caps each at 255 and keeps alpha; a factor above 1
    ''' lightens, as DrawCellBorder does with 1.2. Example: R 200 × 1.2 = 240, while R 250 × 1.2 =
    ''' 300 is capped to 255. A negative factor makes FromArgb throw, and the Catch returns the
    ''' colour unchanged.
    ''' </summary>
    Public Function Darken(ByVal [Color] As Color, ByVal Multiplicator As Single) As Color
        Try
            Return Color.FromArgb([Color].A, Math.Min(CInt([Color].R * Multiplicator), 255), Math.Min(CInt([Color].G * Multiplicator), 255), Math.Min(CInt([Color].B * Multiplicator), 255))
        Catch
            Return Color
        End Try
    End Function

    ''' <summary>
    ''' Moves each channel toward 255 by the given fraction of its remaining distance, keeping
    ''' alpha. Example: R 55 with 0.5 becomes 55 + CInt(200 × 0.5) = 155, and a factor of 1 gives
    ''' white. A factor that drives a channel below 0 makes FromArgb throw, and the input is
    ''' returned.
    ''' </summary>
    Public Function Brighten(ByVal [Color] As Color, ByVal Multiplicator As Single) As Color
        Try
            Return Color.FromArgb([Color].A, Math.Min([Color].R + CInt((255 - [Color].R) * Multiplicator), 255), Math.Min([Color].G + CInt((255 - [Color].G) * Multiplicator), 255), Math.Min([Color].B + CInt((255 - [Color].B) * Multiplicator), 255))
        Catch
            Return Color
        End Try
    End Function
    ''' <summary>
    ''' Keeps RGB and replaces alpha; an Alpha outside 0–255 makes FromArgb throw, and the input
    ''' colour is returned as is.
    ''' </summary>
    Public Function Shine(ByVal [Color] As Color, ByVal Alpha As Integer) As Color
        Try
            Return Color.FromArgb(Alpha, [Color].R, [Color].G, [Color].B)
        Catch
            Return Color
        End Try
    End Function
#End Region

#Region "Enumeration"
    ''' <summary>
    ''' GetImage appends member names to skin image keys, so None is the plain look and any other
    ''' member needs matching files such as "btn_EdgeTop_Clicked".
    ''' </summary>
    Public Enum EffectStyle
        None
        MouseOver
        Clicked
    End Enum

    ''' <summary>
    ''' Only Points triggers truncation in DrawText; Pivot_DrawText truncates regardless of this
    ''' value.
    ''' </summary>
    Public Enum TextCutter
        None
        Points
    End Enum

    ''' <summary>
    ''' Single-bit piece positions for GetImage. The All* members are unions of one column, for
    ''' example AllLeft &amp;H49 = TopLeft &amp;H1 + CenterLeft &amp;H8 + BottomLeft &amp;H40, and
    ''' GetImage adds no suffix for them.
    ''' </summary>
    Public Enum ImageSnippet
        TopLeft = &H1
        Top = &H2
        TopRight = &H4
        CenterLeft = &H8
        Center = &H10
        CenterRight = &H20
        BottomLeft = &H40
        Bottom = &H80
        BottomRight = &H100
        AllLeft = &H49
        AllMiddle = &H92
        AllRight = &H124
    End Enum

    ''' <summary>
    ''' Unlike ImageSnippet, these are sequential numbers, not bits: right (&amp;H3) equals left Or
    ''' top.
    ''' </summary>
    Public Enum Edge
        left = &H1
        top = &H2
        right = &H3
        bottom = &H4
    End Enum

    ''' <summary>
    ''' Only SingleLine, DahsedLine, DotLine and DashedDotLine change the pen in the line and border
    ''' methods; the rest draw solid.
    ''' </summary>
    Public Enum BorderStyle
        SingleLine
        DoubleLine
        DahsedLine
        DotLine
        DashedDotLine
        NoLine
        Image
        None
        Column
    End Enum

    ''' <summary>
    ''' Selects the fill in the ColorStyle DrawCell overloads; Normal is solid BaseColor, and the
    ''' others run a gradient from BlurColor to BaseColor.
    ''' </summary>
    Public Enum ColorStyle
        LinearGradient_Horizontal
        LinearGradient_Vertical
        LinearGradient_BackwardDiagonal
        LinearGradient_ForwardDiagonal
        Normal
    End Enum
#End Region


End Class
