' Paints the chrome of a borderless window: title bar, caption buttons, frame, background and
' small text-with-icon labels. The constructor and the BaseColor setter call SetColors, which
' builds the fonts, pens and brushes that the Draw methods then reuse. DrawTitleBar, DrawBorder
' and CalculateButtonPosition work from the same m_Border padding, and the title bar and button
' layout drop it when the window is maximized. Buttons sit right to left from the title bar's
' right edge in 17-pixel steps, and DrawTitleBar keeps the same 17 pixels per visible button clear
' of caption text. Other theme colors are read from the application's current style, and Dispose
' releases the GDI+ objects this class created.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports OblaTec.BW2Browser.Forms

Public Class BW2FormSkin
    Implements IFormSkin

    ''' <summary>
    ''' Frame thickness on each side. DrawBorder uses it as the width of each gradient band, and the
    ''' title bar and button layout shift by it when the window is not maximized. m_IconArea is
    ''' computed from it once in the constructor, so a derived class that changes it later does not
    ''' move the icon.
    ''' </summary>
    Protected m_Border As New Padding(3, 3, 3, 3)
    ''' <summary>
    ''' Returned by TitleBarHeight for every form and window state.
    ''' </summary>
    Private m_TitleBarHeight As Integer = 22
    ''' <summary>
    ''' Every button reports this size, and CalculateButtonPosition steps by its width plus 1 (17
    ''' pixels). That matches the 17 pixels per button that DrawTitleBar reserves.
    ''' </summary>
    Private m_ButtonSize As New Size(16, 16)

    ''' <summary>
    ''' Fixed in the constructor at (Left + 4, Top + 3) with the default border, which is (7, 6, 16,
    ''' 16).
    ''' </summary>
    Private m_IconArea As Rectangle

    ''' <summary>
    ''' SetColors compares against this value to skip rebuilding. The background brush and the
    ''' inactive hovered-button brush are derived from it.
    ''' </summary>
    Private m_BaseColor As Color
    ''' <summary>
    ''' Overwritten on every DrawBorder call. It is white while the four bands are filled, then the
    ''' outline color.
    ''' </summary>
    Private m_BorderColor As Color

    Protected m_TitleFont As Font
    Protected m_Font As Font


    ''' <summary>
    ''' Used only by DrawTextAndImage. LineLimit shows only whole lines that fit, and trimmed text
    ''' ends in an ellipsis.
    ''' </summary>
    Private m_StringFormat As StringFormat

    Private m_SunPen As Pen
    Private m_ShadowPen As Pen
    Protected m_TitleSeparateLinePen As Pen

    Private m_BackgroundBrush As Brush
    Private m_FontBrush As Brush

    Protected m_TitleFontBrush As Brush
    Protected m_TitleBarOfInactiveFormBrush As Brush
    Protected m_TitleBarBrush As Brush
    Private m_HoveredButtonOfInactiveFormBrush As Brush
    Private m_HoveredButtonBrush As Brush
    Protected m_ControlSkin As IControlSkin
    ''' <summary>
    ''' Read from the current style when the instance is created. The color properties below all
    ''' read from this same object.
    ''' </summary>
    Private m_Colors As Colors = Application.CurrentInstance.CurrentStyle.Colors
#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' To detect redundant dispose calls
#End Region

    ''' <summary>
    ''' The icon area is computed before SetColors. Passing True to SetColors forces every GDI+
    ''' object to be built on the first call.
    ''' </summary>
    Public Sub New(ByVal controlSkin As IControlSkin)
        m_ControlSkin = controlSkin

        m_IconArea = New Rectangle(m_Border.Left + 4, _
                m_Border.Top + 3, 16, 16)

        m_StringFormat = New StringFormat(StringFormatFlags.LineLimit)
        m_StringFormat.Trimming = StringTrimming.EllipsisCharacter
        SetColors(Color.FromArgb(130, 160, 186), True)
    End Sub

    ''' <summary>
    ''' Hook called last in SetColors, after every brush, pen and font has been replaced. An
    ''' override can therefore swap the protected ones for its own.
    ''' </summary>
    Protected Overridable Sub OnSetColors(ByVal newColor As Color, ByVal setColor As Boolean)

    End Sub

    Public Overridable ReadOnly Property IsUseFontFromSkin As Boolean Implements IFormSkin.IsUseFontFromSkin
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Color.Empty signals that this skin supplies no ribbon element color.
    ''' </summary>
    Public Overridable ReadOnly Property RibbonElementBackColor() As Color Implements IFormSkin.RibbonElementBackColor
        Get
            Return Color.Empty
        End Get
    End Property

    Public Overridable ReadOnly Property ToolBarItemsLocation() As ToolBarItemsLocation _
      Implements IFormSkin.ToolBarItemsLocation
        Get
            Return ToolBarItemsLocation.Left
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds every color-dependent GDI+ object. It returns early only when the color is
    ''' unchanged and setColor is False, which makes setting BaseColor to its current value a no-op.
    ''' Each old object is disposed before its replacement is created, so repeated calls do not
    ''' accumulate handles. m_StringFormat is not touched here.
    ''' </summary>
    Protected Sub SetColors(ByVal newColor As Color, ByVal setColor As Boolean)
        If m_BaseColor.Equals(newColor) AndAlso Not setColor Then
            Return
        End If

        m_BaseColor = newColor

        If m_Font IsNot Nothing Then
            m_Font.Dispose()
        End If

        If m_TitleFont IsNot Nothing Then
            m_TitleFont.Dispose()
        End If
        If m_SunPen IsNot Nothing Then
            m_SunPen.Dispose()
        End If
        If m_ShadowPen IsNot Nothing Then
            m_ShadowPen.Dispose()
        End If
        If m_BackgroundBrush IsNot Nothing Then
            m_BackgroundBrush.Dispose()
        End If
        If m_FontBrush IsNot Nothing Then
            m_FontBrush.Dispose()
        End If
        If m_TitleBarOfInactiveFormBrush IsNot Nothing Then
            m_TitleBarOfInactiveFormBrush.Dispose()
        End If
        If m_TitleBarBrush IsNot Nothing Then
            m_TitleBarBrush.Dispose()
        End If
        If m_HoveredButtonOfInactiveFormBrush IsNot Nothing Then
            m_HoveredButtonOfInactiveFormBrush.Dispose()
        End If
        If m_HoveredButtonBrush IsNot Nothing Then
            m_HoveredButtonBrush.Dispose()
        End If
        If m_TitleFontBrush IsNot Nothing Then
            m_TitleFontBrush.Dispose()
        End If

        ' The fonts are fixed Tahoma 12 and 8 and do not depend on the color, but they are
        ' recreated on every rebuild.
        m_TitleFont = New Font("Tahoma", 12, FontStyle.Regular)
        m_Font = New Font("Tahoma", 8, FontStyle.Regular)
        m_SunPen = New Pen(ColorAndStyle.Darken(m_BaseColor, 1.2F))
        m_ShadowPen = New Pen(ColorAndStyle.Darken(m_BaseColor, 0.65F))
        ' The title separator pen is disposed here, next to its own creation, instead of in the
        ' block above.
        If m_TitleSeparateLinePen IsNot Nothing Then
            m_TitleSeparateLinePen.Dispose()
        End If
        m_TitleSeparateLinePen = New Pen(Color.LightGray, 1)
        m_BackgroundBrush = New SolidBrush(m_BaseColor)
        m_FontBrush = New SolidBrush(Color.Black)

        ' Active and inactive title bars are both white. Only the inactive hovered-button brush
        ' follows the base color.
        m_TitleBarBrush = New SolidBrush(Color.White)
        m_HoveredButtonBrush = New SolidBrush( _
                ColorAndStyle.Blend(Color.WhiteSmoke, ColorAndStyle.Darken(Color.White, 0.75F), 70))

        m_TitleBarOfInactiveFormBrush = New SolidBrush(Color.White)
        m_HoveredButtonOfInactiveFormBrush = New SolidBrush( _
            ColorAndStyle.Blend(Color.WhiteSmoke, ColorAndStyle.Darken(m_BaseColor, 1.05F), 70))

        m_TitleFontBrush = New SolidBrush(Color.FromArgb(125, 125, 125))

        OnSetColors(newColor, setColor)
    End Sub

    ''' <summary>
    ''' The main form's title bar is drawn exactly like any other form's.
    ''' </summary>
    Public Overridable Sub DrawMainFormTitleBar(ByVal g As Graphics, ByVal rect As Rectangle, _
            ByVal text As String, ByVal iconKey As String, ByVal isActiveForm As Boolean, _
            ByVal countVisibleButton As Integer, ByVal windowState As FormWindowState) Implements IFormSkin.DrawMainFormTitleBar

        DrawTitleBar(g, rect, text, iconKey, isActiveForm, countVisibleButton, windowState)
    End Sub

    ''' <summary>
    ''' Fills the bar, draws the optional icon and the caption, then a separator line. Caption width
    ''' is rect.Width - buttons*17 - x + rect.X. For example, with rect.X 0 and width 400, a
    ''' 16-pixel icon (x = 7 + 16 + 5 = 28) and 3 buttons, the text gets 400 - 51 - 28 = 321 pixels
    ''' and is vertically centred in the bar.
    ''' </summary>
    Public Overridable Sub DrawTitleBar(ByVal g As Graphics, ByVal rect As Rectangle, ByVal text As String, _
                ByVal iconKey As String, ByVal isActiveForm As Boolean, ByVal countVisibleButton As Integer, _
                ByVal windowState As FormWindowState) Implements IFormSkin.DrawTitleBar

        If isActiveForm Then
            g.FillRectangle(m_TitleBarBrush, rect)
        Else
            g.FillRectangle(m_TitleBarOfInactiveFormBrush, rect)
        End If

        Dim x As Integer = m_IconArea.X
        Dim y As Integer = m_IconArea.Y

        ' A Nothing key also compares equal to "" in VB, so it skips the icon as well.
        If iconKey <> "" Then
            Dim icon As Icon = Application.CurrentInstance.Portal.Images.GetIcon(iconKey)
            Dim iconRect As Rectangle = m_IconArea

            ' When maximized, no frame is drawn, so the icon moves back by the border, for example
            ' from (7, 6) to (4, 3).
            If windowState = FormWindowState.Maximized Then
                iconRect.X -= m_Border.Left
                iconRect.Y -= m_Border.Top
            End If

            g.DrawIcon(icon, iconRect)
            ' Text starts 5 pixels after the icon's actual width.
            x += icon.Width + 5
        End If

        ' Vertical offset for text and line: zero when maximized, otherwise the border padding.
        Dim m As New Padding(0)

        If windowState <> FormWindowState.Maximized Then
            m = m_Border
        End If

        If text <> "" Then
            ' A local format is used so the shared m_StringFormat, which has LineLimit, is not
            ' changed. It is disposed right after drawing.
            Dim sf As New StringFormat

            sf.Trimming = StringTrimming.EllipsisCharacter
            sf.LineAlignment = StringAlignment.Center
            sf.Alignment = StringAlignment.Near

            g.DrawString(text, m_TitleFont, m_TitleFontBrush, _
                New Rectangle(x, _
                    m.Top, _
                    rect.Width - (countVisibleButton * 17) _
                        - x + rect.X, _
                    rect.Height), _
                    sf)

            sf.Dispose()
        End If

        ' Drawn 2 pixels above the bottom of the bar. With height 22 and a top border of 3, that
        ' is y = 23, running from rect.X to rect.Width + m.Left - 1.
        g.DrawLine(m_TitleSeparateLinePen, _
                rect.X, rect.Height + m.Top - 2, _
                rect.Width + m.Left - 1, rect.Height + m.Top - 2)
    End Sub

    ''' <summary>
    ''' Hover and Checked both fill the same area, starting 3 pixels lower and 2 pixels shorter than
    ''' the button. For example, a button at (380, 3, 16, 16) gets a fill of (380, 6, 16, 14). The
    ''' glyph comes from the control skin by key. A key with no mapping, or a missing image, leaves
    ''' only the background.
    ''' </summary>
    Public Overridable Sub DrawButton(ByVal g As Graphics, ByVal rect As Rectangle, _
            ByVal buttonKey As TitleBarButtonKey, ByVal buttonState As TitleBarButtonState, _
            ByVal isActiveForm As Boolean, ByVal windowState As FormWindowState) Implements IFormSkin.DrawButton

        Dim backgroundBrush As Brush = Nothing

        If isActiveForm Then
            backgroundBrush = m_HoveredButtonBrush
        Else
            backgroundBrush = m_HoveredButtonOfInactiveFormBrush
        End If

        If (buttonState And TitleBarButtonState.Hover) = TitleBarButtonState.Hover Then
            g.FillRectangle(backgroundBrush, rect.X, rect.Y + 3, rect.Width, rect.Height - 2)
        End If

        If (buttonState And TitleBarButtonState.Checked) = TitleBarButtonState.Checked Then
            g.FillRectangle(backgroundBrush, rect.X, rect.Y + 3, rect.Width, rect.Height - 2)
        End If


        Dim imageKey As String = Nothing

        Dim image As Image = Nothing
        ' Keys not listed here leave imageKey as Nothing, and no glyph is drawn.
        Select Case buttonKey
            Case TitleBarButtonKey.Cross
                imageKey = "titleBarButtonCross"
            Case TitleBarButtonKey.Maximize
                imageKey = "titleBarButtonMaximize"
            Case TitleBarButtonKey.Minimize
                imageKey = "titleBarButtonMinimize"
            Case TitleBarButtonKey.Cascade
                imageKey = "titleBarButtonCascade"
            Case TitleBarButtonKey.Pin
                imageKey = "titleBarButtonPin"
        End Select
        If imageKey IsNot Nothing Then
            image = m_ControlSkin.GetImage(imageKey)
            If image IsNot Nothing Then
                g.DrawImage(image, rect)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Fills four trapezoids, one per side, each as deep as that side's border, and meeting the
    ''' others diagonally at the corners. Each gradient runs across the band's thickness. Both end
    ''' colors are white here, so the bands come out solid. A 1-pixel outline is then drawn in the
    ''' active or inactive color.
    ''' </summary>
    Public Overridable Sub DrawBorder(ByVal g As Graphics, ByVal rect As Rectangle, _
            ByVal isActiveForm As Boolean) Implements IFormSkin.DrawBorder

        m_BorderColor = Color.White

        Dim colorTitleBar As Color = m_BorderColor
        Dim backgroundColor1 As Color = m_BorderColor

        ' Horizontal gradient from the outer left edge to the inner edge, taken at half the
        ' height.
        Dim lgBrush As LinearGradientBrush = _
                New LinearGradientBrush( _
                    New Point(rect.X, rect.Y + CInt(rect.Height / 2)), _
                    New Point(rect.X + m_Border.Left, rect.Y + CInt(rect.Height / 2)), _
                    colorTitleBar, m_BorderColor)

        ' Path point types: 0 starts a figure and 1 adds a line. CloseAllFigures joins the last
        ' point back to the first.
        Dim gp As New GraphicsPath( _
                New Point() { _
                    New Point(rect.X, rect.Y), _
                    New Point(rect.X + m_Border.Left, rect.Y + m_Border.Left), _
                    New Point(rect.X + m_Border.Left, rect.Y + rect.Height - m_Border.Left), _
                    New Point(rect.X, rect.Y + rect.Height)}, _
                    New Byte() {0, 1, 1, 1})

        gp.CloseAllFigures()
        g.FillPath(lgBrush, gp)

        lgBrush.Dispose()
        gp.Dispose()


        ' Despite its name, this is a vertical linear gradient across the top band.
        Dim radialBrush As LinearGradientBrush = _
                New LinearGradientBrush( _
                    New Point(rect.X + CInt(rect.Width / 2), rect.Y), _
                    New Point(rect.X + CInt(rect.Width / 2), rect.Y + m_Border.Top), _
                    colorTitleBar, m_BorderColor)

        gp = New GraphicsPath( _
                New Point() { _
                    New Point(rect.X, rect.Y), _
                    New Point(rect.X + m_Border.Top, rect.Y + m_Border.Top), _
                    New Point(rect.X + rect.Width - m_Border.Top, rect.Y + m_Border.Top), _
                    New Point(rect.X + rect.Width, rect.Y)}, _
                    New Byte() {0, 1, 1, 1})

        gp.CloseAllFigures()
        g.FillPath(radialBrush, gp)

        radialBrush.Dispose()
        gp.Dispose()

        ' The right band's gradient runs inward from the outer edge to one pixel past the border.
        lgBrush = _
            New LinearGradientBrush( _
                New Point(rect.X + rect.Width, rect.Y + CInt(rect.Height / 2)), _
                New Point(rect.X + rect.Width - m_Border.Right - 1, rect.Y + CInt(rect.Height / 2)), _
                backgroundColor1, m_BorderColor)

        gp = New GraphicsPath( _
                New Point() { _
                    New Point(rect.X + rect.Width, rect.Y), _
                    New Point(rect.X + rect.Width - m_Border.Right, rect.Y + m_Border.Right), _
                    New Point(rect.X + rect.Width - m_Border.Right, rect.Y + rect.Height - m_Border.Right), _
                    New Point(rect.X + rect.Width, rect.Y + rect.Height)}, _
                    New Byte() {0, 1, 1, 1})

        gp.CloseAllFigures()
        g.FillPath(lgBrush, gp)

        lgBrush.Dispose()
        gp.Dispose()

        lgBrush = _
            New LinearGradientBrush( _
                New Point(rect.X + CInt(rect.Width / 2), rect.Y + rect.Height), _
                New Point(rect.X + CInt(rect.Width / 2), rect.Y + rect.Height - m_Border.Bottom - 1), _
                backgroundColor1, m_BorderColor)

        ' The bottom band's points start at the bottom-right corner and go round to the inner
        ' edge.
        gp = New GraphicsPath( _
                New Point() { _
                    New Point(rect.X + rect.Width, rect.Y + rect.Height), _
                    New Point(rect.X, rect.Y + rect.Height), _
                    New Point(rect.X + m_Border.Bottom, rect.Y + rect.Height - m_Border.Bottom), _
                    New Point(rect.X + rect.Width - m_Border.Bottom, rect.Y + rect.Height - m_Border.Bottom)}, _
                    New Byte() {0, 1, 1, 1})

        gp.CloseAllFigures()
        g.FillPath(lgBrush, gp)

        lgBrush.Dispose()
        gp.Dispose()


        ' The outline color is chosen after the fills. It stays in m_BorderColor until the next
        ' call resets it to white.
        If isActiveForm Then
            m_BorderColor = Color.FromArgb(69, 145, 242)
        Else
            m_BorderColor = Color.Gray
        End If

        Using borderPen As New Pen(m_BorderColor)
            ' Width and height are reduced by 1 because DrawRectangle with a 1-pixel pen covers
            ' one extra pixel on the right and bottom.
            g.DrawRectangle(borderPen, New Rectangle(rect.X, rect.Y, rect.Width - 1, rect.Height - 1))
        End Using
    End Sub

    ''' <summary>
    ''' Only the invalidated clip area is filled, using the base color brush.
    ''' </summary>
    Public Overridable Sub DrawBackground(ByVal g As Graphics, ByVal clientRect As Rectangle, _
            ByVal clipRect As Rectangle, ByVal offset As Point) _
                Implements IFormSkin.DrawBackground

        g.FillRectangle(m_BackgroundBrush, clipRect)
    End Sub

    ''' <summary>
    ''' The icon is drawn at its own size at the rect's top-left. Text starts after the icon plus 3
    ''' pixels, or after 3 pixels if there is no icon, since sizeIcon stays 0. For example, a
    ''' 16-pixel icon in (10, 10, 200, 20) puts the text in (29, 10, 181, 20).
    ''' </summary>
    Public Overridable Sub DrawTextAndImage(ByVal g As Graphics, ByVal rect As Rectangle, ByVal text As String, ByVal iconName As String) Implements IFormSkin.DrawTextAndImage
        Dim icon As Image = ControlSkin.GetImage(iconName)
        Dim sizeIcon As Integer

        If icon IsNot Nothing Then
            g.DrawImage(icon, New Rectangle(rect.Location, icon.Size))
            sizeIcon = icon.Width
        End If

        If text <> "" Then
            Dim rectText As New Rectangle(rect.X + sizeIcon + 3, rect.Y, rect.Width - sizeIcon - 3, rect.Height)

            g.DrawString(text, m_Font, m_FontBrush, rectText, m_StringFormat)
        End If
    End Sub

    ''' <summary>
    ''' Stretches the control skin's image over the whole rect when it has one; otherwise nothing is
    ''' drawn. Sampling from half-pixel coordinates with nearest-neighbour interpolation keeps the
    ''' stretched edges from blending with pixels outside the image. The interpolation mode stays
    ''' set on g after this call.
    ''' </summary>
    Public Overridable Sub DrawInactiveFormEffect(ByVal g As Graphics, ByVal rect As Rectangle) Implements OblaTec.BW2Browser.Skin.IFormSkin.DrawInactiveFormEffect
        Dim image As Image = Nothing
        If m_ControlSkin.HasImage("InactiveFormEffect") Then
            image = m_ControlSkin.GetImage("InactiveFormEffect")
        End If

        If image IsNot Nothing Then
            Dim srcRect As RectangleF = New RectangleF(0.5F, 0.5F, image.Width - 1, image.Height - 1)

            g.InterpolationMode = InterpolationMode.NearestNeighbor

            g.DrawImage(image, New Rectangle(rect.X, rect.Y, rect.Width, rect.Height), srcRect, GraphicsUnit.Pixel)
        End If
    End Sub

    Public Overridable ReadOnly Property Border As Padding Implements IFormSkin.Border
        Get
            Return m_Border
        End Get
    End Property

    ''' <summary>
    ''' Both arguments are ignored, so every form gets the same height.
    ''' </summary>
    Public Overridable ReadOnly Property TitleBarHeight(ByVal isMainForm As Boolean, _
                Optional ByVal windowState As FormWindowState = FormWindowState.Normal) As Integer Implements IFormSkin.TitleBarHeight
        Get
            Return m_TitleBarHeight
        End Get
    End Property

    Public Overridable ReadOnly Property IconArea As Rectangle Implements IFormSkin.IconArea
        Get
            Return m_IconArea
        End Get
    End Property

    ''' <summary>
    ''' Passes False, so assigning the current color does not rebuild anything.
    ''' </summary>
    Public Property BaseColor As Color Implements IFormSkin.BaseColor
        Get
            Return m_BaseColor
        End Get
        Set(ByVal value As Color)
            SetColors(value, False)
        End Set
    End Property

    Public Overridable Function GetButtonSize(ByVal buttonKey As TitleBarButtonKey) As Size Implements IFormSkin.GetButtonSize
        Return m_ButtonSize
    End Function

    ''' <summary>
    ''' Slots run right to left: Close, then Maximize or Cascade (sharing one slot), Minimize, Pin.
    ''' Each visible button to the right adds one 17-pixel step. With width 400, not maximized, the
    ''' base x is 400 - 16 - 1 - 3 = 380 and y is 3. Minimize with Close and Maximize visible gets
    ''' offset 2, so x = 346. Close, and any key not handled, stays at the base slot.
    ''' </summary>
    Public Overridable Function CalculateButtonPosition(ByVal rect As Rectangle, _
            ByVal buttonKey As TitleBarButtonKey, ByVal visibleButtons As TitleBarButtonKey, _
            ByVal windowState As FormWindowState) As Point Implements IFormSkin.CalculateButtonPosition

        Dim x As Integer = rect.Width - m_ButtonSize.Width - 1
        Dim y As Integer = 0

        If windowState <> FormWindowState.Maximized Then
            y += m_Border.Top
            x -= m_Border.Right
        End If

        Dim CloseButtonVisible As Boolean = (visibleButtons And TitleBarButtonKey.Cross) = TitleBarButtonKey.Cross
        Dim CascadeButtonVisible As Boolean = (visibleButtons And TitleBarButtonKey.Cascade) = TitleBarButtonKey.Cascade
        Dim MaximizeButtonVisible As Boolean = (visibleButtons And TitleBarButtonKey.Maximize) = TitleBarButtonKey.Maximize
        Dim MinimizeButtonVisible As Boolean = (visibleButtons And TitleBarButtonKey.Minimize) = TitleBarButtonKey.Minimize

        Dim offset As Integer = 0

        If buttonKey = TitleBarButtonKey.Maximize OrElse buttonKey = TitleBarButtonKey.Cascade Then
            If CloseButtonVisible Then
                offset += 1
            End If
        End If

        If buttonKey = TitleBarButtonKey.Minimize Then
            If CascadeButtonVisible OrElse MaximizeButtonVisible Then
                offset += 1
            End If

            If CloseButtonVisible Then
                offset += 1
            End If
        End If

        If buttonKey = TitleBarButtonKey.Pin Then
            If MinimizeButtonVisible Then
                offset += 1
            End If

            If CascadeButtonVisible OrElse MaximizeButtonVisible Then
                offset += 1
            End If

            If CloseButtonVisible Then
                offset += 1
            End If
        End If

        Return New Point(x - offset * (m_ButtonSize.Width + 1), y)
    End Function

    ''' <summary>
    ''' A plain rectangle for every window state, so the window has square corners.
    ''' </summary>
    Public Overridable Function GetWindowRegion(ByVal width As Integer, ByVal height As Integer, Optional ByVal windowState As FormWindowState = FormWindowState.Normal) As Region Implements IFormSkin.GetWindowRegion
        Return New Region(New Rectangle(0, 0, width, height))
    End Function

    ''' <summary>
    ''' GenericTypographic leaves out the padding that DrawString's default format adds, and the
    ''' layout width is capped at 400.
    ''' </summary>
    Public Function MeasureString(ByVal g As Graphics, ByVal text As String) As SizeF Implements IFormSkin.MeasureString
        Return g.MeasureString(text, m_Font, 400, StringFormat.GenericTypographic)
    End Function

    Public ReadOnly Property ControlSkin As IControlSkin Implements IFormSkin.ControlSkin
        Get
            Return m_ControlSkin
        End Get
    End Property

    Public Overridable ReadOnly Property DrawColor As Color Implements IFormSkin.DrawColor
        Get
            Return m_Colors.FormSkinDrawColor
        End Get
    End Property

    Public Overridable ReadOnly Property FocusBrushColor As Color Implements IFormSkin.FocusBrushColor
        Get
            ' menuColor is an Object, so R, G and B are resolved at run time. The result is the
            ' menu focus color at alpha 70.
            Dim menuColor As Object = m_Colors.GetColor("MenuFocus")
            Return Color.FromArgb(70, CInt(menuColor.R), CInt(menuColor.G), CInt(menuColor.B))
        End Get
    End Property

    Public Overridable ReadOnly Property PressedFocusBrushColor As Color Implements IFormSkin.PressedFocusBrushColor
        Get
            ' Same color as FocusBrushColor, but at alpha 160, so the pressed state looks more
            ' opaque.
            Dim menuColor As Object = m_Colors.GetColor("MenuFocus")
            Return Color.FromArgb(160, CInt(menuColor.R), CInt(menuColor.G), CInt(menuColor.B))
        End Get
    End Property

    Public Overridable ReadOnly Property PicNCBackColor As Color Implements IFormSkin.PicNCBackColor
        Get
            Return m_Colors.FormSkinPicNCBackColor
        End Get
    End Property

    Public Overridable ReadOnly Property RTFBoxBackColor As Color Implements IFormSkin.RTFBoxBackColor
        Get
            Return m_Colors.FormSkinRTFBoxBackColor
        End Get
    End Property

    Public Overridable ReadOnly Property RTFBoxForeColor As Color Implements IFormSkin.RTFBoxForeColor
        Get
            Return m_Colors.FormSkinRTFBoxForeColor
        End Get
    End Property

    Public Overridable ReadOnly Property BackColor As Color Implements IFormSkin.BackColor
        Get
            Return m_Colors.FormSkinBackColor
        End Get
    End Property

    Public Overridable ReadOnly Property FontBrushColor As Color Implements IFormSkin.FontBrushColor
        Get
            Return m_Colors.FormSkinFontBrushColor
        End Get
    End Property

    Public Overridable ReadOnly Property ForceStatusBarSize As Integer Implements IFormSkin.ForceStatusBarSize
        Get
            ' Zero: this skin imposes no status bar size.
            Return 0
        End Get
    End Property

#Region "IDisposable Support"
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Any failure while disposing one object moves on to the next. disposedValue is then set
        ' regardless, so a second call does nothing. m_ControlSkin is passed in from outside and
        ' is not disposed here.
        On Error Resume Next

        If Not Me.disposedValue Then
            If disposing Then
                If m_Font IsNot Nothing Then
                    m_Font.Dispose()
                End If

                If m_TitleFont IsNot Nothing Then
                    m_TitleFont.Dispose()
                End If

                If m_StringFormat IsNot Nothing Then
                    m_StringFormat.Dispose()
                End If

                If m_SunPen IsNot Nothing Then
                    m_SunPen.Dispose()
                End If

                If m_ShadowPen IsNot Nothing Then
                    m_ShadowPen.Dispose()
                End If

                If m_TitleSeparateLinePen IsNot Nothing Then
                    m_TitleSeparateLinePen.Dispose()
                End If

                If m_BackgroundBrush IsNot Nothing Then
                    m_BackgroundBrush.Dispose()
                End If

                If m_FontBrush IsNot Nothing Then
                    m_FontBrush.Dispose()
                End If

                If m_TitleBarOfInactiveFormBrush IsNot Nothing Then
                    m_TitleBarOfInactiveFormBrush.Dispose()
                End If

                If m_TitleBarBrush IsNot Nothing Then
                    m_TitleBarBrush.Dispose()
                End If

                If m_HoveredButtonOfInactiveFormBrush IsNot Nothing Then
                    m_HoveredButtonOfInactiveFormBrush.Dispose()
                End If

                If m_HoveredButtonBrush IsNot Nothing Then
                    m_HoveredButtonBrush.Dispose()
                End If

                If m_TitleFontBrush IsNot Nothing Then
                    m_TitleFontBrush.Dispose()
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
