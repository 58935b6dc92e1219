' Sizes, paints and handles clicks for one item on a toolbar, and for a read-only text item on a
' toolbar. BarBody works out the item's width from its caption, 16-pixel picture, drop-down arrow,
' optional additional button and skin padding. It paints through the skin and sends a mouse-down
' to a popup, an additional-button event or a plain click. OnSetSize must run before OnRefresh and
' OnMouseDown, because it stores m_AdditionalButtonWidth, which both use for hit-testing. InfoBody
' reuses the BarBody plumbing but only draws text, and its width can grow but never shrink.
Imports System.Drawing.Drawing2D
Imports OblaTec.BW2Browser.Tools
Imports System.Xml
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Skin

Namespace Controls
    Friend Class BarBody
        Inherits MenuItemBody


        ''' <summary>
        ''' Stored as the ToolBar base type; the Bar property casts it back to the SimpleToolBar
        ''' given to the constructor.
        ''' </summary>
        Private m_Bar As ToolBar

        Private m_TextOffset As Integer = 2
        ''' <summary>
        ''' Only matters when the bar's DrawCaptions is Particular; it then decides whether this
        ''' item shows its caption. It is also passed through to the web layout export.
        ''' </summary>
        Friend m_DrawCaption As Boolean
        Private m_SpaceBetween As Integer = 4
        Private m_DropDownIconWidth As Integer = 10
        ''' <summary>
        ''' Filled in by OnSetSize from the skin, and only when ShowAdditionalButton is set. It
        ''' stays zero until then, so hit-testing before the first sizing sees no button.
        ''' </summary>
        Private m_AdditionalButtonWidth As Integer


        Friend Sub New(ByVal Item As MenuItem, ByVal Bar As SimpleToolBar)
            MyBase.New(Item)
            m_Bar = Bar
        End Sub

        Public ReadOnly Property Bar() As SimpleToolBar
            Get
                Return CType(m_Bar, SimpleToolBar)
            End Get
        End Property

        ''' <summary>
        ''' Converts the screen cursor position to an X offset inside this item. It subtracts the
        ''' host offsets (when a host exists), then the container, bar and item positions from the
        ''' box-relative X.
        ''' </summary>
        Default Friend ReadOnly Property XToClient(ByVal CursorPosition As Point) As Integer
            Get
                Dim X As Integer
                X = m_Bar.Container.Box.PointToClient(Cursor.Position).X
                If m_Bar.Container.Host IsNot Nothing Then X -= (m_Bar.Container.Host.PositionInContainer.X + m_Bar.Container.Host.Position.X)
                X -= (m_Bar.Container.Position.X + m_Bar.Position.X + Position.X)
                Return X
            End Get
        End Property

        ''' <summary>
        ''' Sets a fixed height from the skin. Width is drop-down arrow space (4 + 10, only with
        ''' children and drop-down allowed), plus the additional button, plus left and right
        ''' padding, plus caption text and picture. Example: padding 3/3, arrow shown, caption
        ''' measuring 40 and a picture gives 44 + 20 + 16 + 4 = 84.
        ''' </summary>
        Protected Overrides Sub OnSetSize(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal MaxSize As System.Drawing.Size)
            Dim Height As Integer = Skin.ControlSkin.MenuItemHeight
            Dim DropdownSpace As Integer = 0
            If Item.HasChildren AndAlso Item.AllowDropDown Then
                DropdownSpace = m_SpaceBetween + m_DropDownIconWidth
            End If
            If Item.ShowAdditionalButton Then
                m_AdditionalButtonWidth = Skin.ControlSkin.GetMenuItemAdditionalButtonWidth(Item.SubStyle, m_Bar.DefaultItemSubStyle)
                DropdownSpace += m_AdditionalButtonWidth
            End If

            Dim ItemMeasurement As ControlMeasurement = Skin.ControlSkin.GetMenuItemMeasurment(Item.SubStyle, m_Bar.DefaultItemSubStyle)
            DropdownSpace += ItemMeasurement.Padding.Left + ItemMeasurement.Padding.Right

            ' With no caption shown, or an empty caption, the item is square: the height plus the
            ' extra space.
            If m_Bar.DrawCaptions = ToolBar.DrawCaptionStyle.All OrElse _
                (m_Bar.DrawCaptions = ToolBar.DrawCaptionStyle.Particular AndAlso m_DrawCaption) Then
                If Item.m_CurrentCaption = "" Then
                    Size = New Size(Height + DropdownSpace, Height)
                Else
                    ' The caption gets m_TextOffset on both sides.
                    Dim W As Integer = CInt(Skin.ControlSkin.MeasureString(Draw.GetGraphics, Item.m_CurrentCaption).Width + m_TextOffset * 2)
                    If Item.PictureID = "" Then
                        Size = New Size(W + DropdownSpace, Height)
                    Else
                        ' The 16 is the picture width, with m_SpaceBetween separating picture from
                        ' text.
                        Size = New Size(W + DropdownSpace + 16 + m_SpaceBetween, Height)
                    End If
                End If
            Else
                Size = New Size(Height + DropdownSpace, Height)
            End If
        End Sub

        ''' <summary>
        ''' Works out hover and pressed states, paints the background and borders, and draws the
        ''' drop-down arrow when the item drops down. It then draws the additional button and the
        ''' caption or picture. In the drop-down branch it also resets Size.Width.
        ''' </summary>
        Protected Overrides Sub OnRefresh(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal Hover As Boolean, ByVal Pressing As Boolean, ByVal Pressed As Boolean)
            Dim State As OblaTec.BW2Browser.Skin.ControlState
            Dim ButtonState As OblaTec.BW2Browser.Skin.ControlState
            Dim ItemMeasurement As ControlMeasurement = Skin.ControlSkin.GetMenuItemMeasurment(Item.SubStyle, m_Bar.DefaultItemSubStyle)
            ' X is measured from the live cursor rather than from the Hover flag. This lets the
            ' additional button be highlighted apart from the rest of the item.
            Dim X = XToClient(Cursor.Position) + 2
            ' A disabled item or bar never shows hover or pressed, whatever the caller passed.
            If Not Me.Item.Enabled OrElse Not Me.m_Bar.Enabled Then
                Pressing = False
                Hover = False
                Pressed = False
            End If
            If Not Item.Enabled OrElse Not m_Bar.Enabled Then
                State = State Or ControlState.Disabled
                ButtonState = ButtonState Or ControlState.Disabled
            End If
            Dim AdditionalButtonHover As Boolean = False
            If Item.ShowAdditionalButton Then
                ' Without a drop-down, the button zone runs from the button's left edge (inside
                ' the right padding) to the item's right edge. With a drop-down, the button sits
                ' just left of the 10-pixel arrow.
                If Not Item.HasChildren OrElse Not Item.AllowDropDown Then
                    If X >= Size.Width - m_AdditionalButtonWidth - ItemMeasurement.Padding.Right AndAlso X <= Size.Width Then
                        AdditionalButtonHover = True
                    End If
                ElseIf X >= Size.Width - m_DropDownIconWidth - m_AdditionalButtonWidth Then
                    If X <= Size.Width - m_DropDownIconWidth Then
                        AdditionalButtonHover = True
                    End If
                End If
            End If

            Dim DrawItemBackground As Boolean = False
            ' Default sub-styles, and sub-styles with no "MenuItemL_" skin image, are painted
            ' piece by piece here. Otherwise a single DrawMenuItemBackground call at
            ' PostDrawBackground paints the whole item with the final State.
            If String.IsNullOrEmpty(Item.SubStyle) OrElse Item.SubStyle = "TOOLBARDEFAULT" Then
                DrawItemBackground = True
            Else
                If Not Skin.ControlSkin.HasImage("MenuItemL_" & Item.SubStyle) Then
                    DrawItemBackground = True
                End If
            End If


            Dim Width As Integer = ItemMeasurement.Padding.Left

            If Not Item.HasChildren OrElse Not Item.AllowDropDown Then
                ' A checked checkbox item in button style keeps a checked look, adds hover when
                ' hovered, and skips the normal hover and pressed painting.
                If TypeOf Item Is CheckBoxMenuItem AndAlso CType(Item, CheckBoxMenuItem).Style = CheckBoxMenuItem.CheckBoxStyle.Button AndAlso Item.Checked Then
                    State = State Or ControlState.Checked
                    If Hover Then State = State Or ControlState.Hover

                    If DrawItemBackground Then
                        Skin.ControlSkin.DrawMenuItemBackground(Draw, New Rectangle(New Point(0, 0), Size), Item.SubStyle, m_Bar.DefaultItemSubStyle, State)
                        Skin.ControlSkin.DrawMenuItemBorder(Draw, New Rectangle(New Point(0, 0), Size), Item.SubStyle, m_Bar.DefaultItemSubStyle, State)
                    End If
                    GoTo PostDrawBackground
                End If

                If Hover Then
                    ' When the cursor is over the additional button, the main part is not
                    ' highlighted; the button block further down paints itself instead.
                    If AdditionalButtonHover AndAlso DrawItemBackground Then

                    Else
                        ' Assigning rather than OR-ing is harmless here, because Hover is already
                        ' false for disabled items.
                        State = ControlState.Hover
                        If Pressing Or Pressed Then State = State Or ControlState.Pressing Or ControlState.Pressed

                        Dim BackgroundRect As Rectangle
                        If Item.ShowAdditionalButton Then
                            ' The highlighted area stops short of the additional button, so the
                            ' two parts look separate.
                            BackgroundRect = New Rectangle(New Point(0, 0), New Size(Size.Width - m_AdditionalButtonWidth + 1 - ItemMeasurement.Padding.Right, Size.Height))
                        Else
                            BackgroundRect = New Rectangle(New Point(0, 0), Size)
                        End If

                        If DrawItemBackground Then

                            Skin.ControlSkin.DrawMenuItemBackground(Draw, BackgroundRect, Item.SubStyle, m_Bar.DefaultItemSubStyle, State)
                            Skin.ControlSkin.DrawMenuItemBorder(Draw, BackgroundRect, Item.SubStyle, m_Bar.DefaultItemSubStyle, State)
                        End If
                    End If
                End If
                If Pressed Then

                    ' With an additional button, State keeps its hover value so the shared button
                    ' border matches the hover look.
                    If Not Item.ShowAdditionalButton Then State = ControlState.Pressed
                    If DrawItemBackground Then
                        Skin.ControlSkin.DrawMenuItemBorder(Draw, New Rectangle(New Point(0, 0), Size), Item.SubStyle, m_Bar.DefaultItemSubStyle, ControlState.Pressed)
                    End If

                    GoTo PostDrawBackground
                End If

PostDrawBackground:
                If Not DrawItemBackground Then
                    Skin.ControlSkin.DrawMenuItemBackground(Draw, New Rectangle(New Point(0, 0), Size), Item.SubStyle, m_Bar.DefaultItemSubStyle, State)

                End If
                If DrawItemBackground Then
                    ' A hovered item with an additional button gets one border around the whole
                    ' item, so both parts look joined.
                    If Hover AndAlso Item.ShowAdditionalButton Then
                        Skin.ControlSkin.DrawMenuItemBorder(Draw, New Rectangle(New Point(0, 0), Size), Item.SubStyle, m_Bar.DefaultItemSubStyle, ControlState.Hover)
                    End If
                End If
            Else
                ' Drop-down items get their width recomputed here from caption, picture, gaps,
                ' arrow and button. Padding is not included, unlike OnSetSize. Example: height 22,
                ' no caption, picture, no button gives 16 + 6 + 0 + 4 + 10 = 36.
                Dim TextWidth As Integer = 0
                If m_Bar.DrawCaptions = ToolBar.DrawCaptionStyle.All OrElse _
                    (m_Bar.DrawCaptions = ToolBar.DrawCaptionStyle.Particular AndAlso m_DrawCaption) Then

                    TextWidth = CInt(Me.Skin.ControlSkin.MeasureString(Draw.GetGraphics, Item.m_CurrentCaption).Width + m_TextOffset)
                End If
                Dim PictureWidth As Integer = 0
                If Me.PictureKey IsNot Nothing Then PictureWidth = 16
                Dim SpaceBetween As Integer = m_SpaceBetween
                If TextWidth = 0 Then
                    ' With no caption, the gap is sized so that picture plus gap equals the item
                    ' height, keeping the icon part square.
                    SpaceBetween = Size.Height - 16
                End If
                Dim ButtonWidth As Integer = 0
                If Item.ShowAdditionalButton Then
                    ButtonWidth = m_AdditionalButtonWidth
                End If
                Size = New Size(PictureWidth + SpaceBetween + TextWidth + m_SpaceBetween + m_DropDownIconWidth + ButtonWidth, Size.Height)
                ' Width now holds the space held back on the right (4 \ 2 + 10 = 12). The caption
                ' and picture rectangles below use Size.Width - Width, so they stay clear of the
                ' arrow.
                Width = m_SpaceBetween \ 2 + m_DropDownIconWidth
                If Hover Then
                    If Not AdditionalButtonHover Then
                        State = ControlState.Hover
                        If Pressing Or Pressed Then State = State Or ControlState.Pressing Or ControlState.Pressed
                    End If
                End If

                If Item.ShowAdditionalButton Then
                    If Hover AndAlso Not AdditionalButtonHover Then
                        ' Two pieces of background are painted, left of the button and over the
                        ' arrow, leaving the button area for its own painting.
                        Skin.ControlSkin.DrawMenuItemBackground(Draw, New Rectangle(New Point(0, 0), New Size(Size.Width - m_DropDownIconWidth - m_AdditionalButtonWidth, Size.Height)), Item.SubStyle, m_Bar.DefaultItemSubStyle, State)
                        Skin.ControlSkin.DrawMenuItemBackground(Draw, New Rectangle(New Point(Size.Width - m_DropDownIconWidth, 0), New Size(m_DropDownIconWidth, Size.Height)), Item.SubStyle, m_Bar.DefaultItemSubStyle, State)

                    End If
                    If Hover Then
                        ' The extra coordinates give the x of the boundary before the arrow, from
                        ' top to bottom, so the skin can mark the split part.
                        Skin.ControlSkin.DrawMenuItemBorder(Draw, New Rectangle(New Point(0, 0), Size), PictureWidth + SpaceBetween + TextWidth + m_SpaceBetween + ButtonWidth, 0, PictureWidth + SpaceBetween + TextWidth + m_SpaceBetween + ButtonWidth, Size.Height, Item.SubStyle, m_Bar.DefaultItemSubStyle, ControlState.Hover)
                    End If
                Else
                    If Hover AndAlso Not AdditionalButtonHover Then

                        Skin.ControlSkin.DrawMenuItemBackground(Draw, New Rectangle(New Point(0, 0), Size), Item.SubStyle, m_Bar.DefaultItemSubStyle, State)
                        Skin.ControlSkin.DrawMenuItemBorder(Draw, New Rectangle(New Point(0, 0), Size), PictureWidth + SpaceBetween + TextWidth + m_SpaceBetween, 0, PictureWidth + SpaceBetween + TextWidth + m_SpaceBetween, Size.Height, Item.SubStyle, m_Bar.DefaultItemSubStyle, State)
                    End If
                End If

                ' Errors from drawing the arrow image are swallowed, so a skin without
                ' "DropDownToolBarButton" still paints the rest.
                Try
                    Skin.ControlSkin.DrawImage(Draw, New Rectangle(PictureWidth + SpaceBetween + TextWidth + m_SpaceBetween + ButtonWidth, 0, Size.Width - (PictureWidth + TextWidth + m_SpaceBetween - ButtonWidth), Size.Height), "DropDownToolBarButton", State, New IconInfo(IconAlignment.Left, IconAlignment.Center))
                Catch
                End Try
            End If

            ' The button rectangle matches the hit zones used in OnRefresh and OnMouseDown: left
            ' of the arrow when there is a drop-down, otherwise against the right padding.
            If Item.ShowAdditionalButton Then
                Dim AdditionalButtonRect As Rectangle
                If Item.AllowDropDown AndAlso Item.HasChildren Then
                    AdditionalButtonRect = New Rectangle(Size.Width - m_DropDownIconWidth - m_AdditionalButtonWidth, 0, m_AdditionalButtonWidth, Size.Height)
                Else
                    AdditionalButtonRect = New Rectangle(Size.Width - m_AdditionalButtonWidth - ItemMeasurement.Padding.Right, 0, m_AdditionalButtonWidth, Size.Height)
                End If

                If AdditionalButtonHover Then
                    If Hover Then ButtonState = ButtonState Or ControlState.Hover
                    If Pressed Then ButtonState = ButtonState Or ControlState.Pressed
                    If DrawItemBackground Then
                        Skin.ControlSkin.DrawMenuItemBackground(Draw, AdditionalButtonRect, Item.SubStyle, m_Bar.DefaultItemSubStyle, ButtonState)
                        Skin.ControlSkin.DrawMenuItemBorder(Draw, AdditionalButtonRect, Item.SubStyle, m_Bar.DefaultItemSubStyle, ButtonState)
                    End If
                ElseIf Hover Then
                    ' While the main part is hovered, only a drop-down item borders the button;
                    ' without a drop-down, the hover border from the first branch already covers
                    ' it.
                    If Item.AllowDropDown AndAlso Item.HasChildren Then
                        Skin.ControlSkin.DrawMenuItemBorder(Draw, AdditionalButtonRect, Item.SubStyle, m_Bar.DefaultItemSubStyle, State)
                    End If
                End If
                ' The button glyph is always drawn, using ButtonState, which carries only Disabled
                ' unless the button itself is hovered.
                Skin.ControlSkin.DrawMenuItemAdditionalButton(Draw, AdditionalButtonRect, Item.SubStyle, m_Bar.DefaultItemSubStyle, ButtonState)
            End If
            If m_Bar.DrawCaptions = ToolBar.DrawCaptionStyle.All OrElse _
                (m_Bar.DrawCaptions = ToolBar.DrawCaptionStyle.Particular AndAlso m_DrawCaption) Then
                If Item.m_CurrentCaption <> "" Then
                    ' Captioned items draw text and picture left-aligned from the left padding,
                    ' trimmed with an ellipsis. Picture-only items centre the picture instead.
                    Skin.ControlSkin.DrawTextAndImage(Draw, New Rectangle(ItemMeasurement.Padding.Left, 0, Size.Width - Width, Size.Height), State, Item.m_CurrentCaption, PictureKey, New TextRenderInfo(Global.OblaTec.BW2Browser.Skin.TextAlignment.Left, Global.OblaTec.BW2Browser.Skin.TextAlignment.Center, StringTrimming.EllipsisCharacter), Nothing)
                    If Item.PictureKeyOverlay <> "" Then
                        Select Case Item.PictureKeyOverlay
                            Case Else
                                Skin.ControlSkin.DrawImage(Draw, New Rectangle(0, 0, Size.Width - Width, Size.Height), Item.PictureKeyOverlay, State, New IconInfo(IconAlignment.Left, IconAlignment.Center))
                        End Select
                    End If
                Else
                    If PictureKey IsNot Nothing Then
                        Try
                            Skin.ControlSkin.DrawImage(Draw, New Rectangle(0, 0, Size.Width - Width, Size.Height), PictureKey, State, New IconInfo(IconAlignment.Center, IconAlignment.Center))
                        Catch
                        End Try
                    End If
                    If Item.PictureKeyOverlay <> "" Then
                        Select Case Item.PictureKeyOverlay
                            Case Else
                                Skin.ControlSkin.DrawImage(Draw, New Rectangle(0, 0, Size.Width - Width, Size.Height), Item.PictureKeyOverlay, State, New IconInfo(IconAlignment.Center, IconAlignment.Center))
                        End Select
                    End If
                End If
            Else
                If PictureKey IsNot Nothing Then
                    Try
                        Skin.ControlSkin.DrawImage(Draw, New Rectangle(0, 0, Size.Width - Width, Size.Height), PictureKey, State, New IconInfo(IconAlignment.Center, IconAlignment.Center))
                    Catch
                    End Try
                End If
                If Item.PictureKeyOverlay <> "" Then
                    Select Case Item.PictureKeyOverlay
                        Case Else
                            Skin.ControlSkin.DrawImage(Draw, New Rectangle(0, 0, Size.Width - Width, Size.Height), Item.PictureKeyOverlay, State, New IconInfo(IconAlignment.Center, IconAlignment.Center))
                    End Select
                End If
            End If

        End Sub

        ''' <summary>
        ''' Sends a mouse-down to one of three targets: the item's popup (drop-down items), the
        ''' additional-button event, or a plain Click. Only buttons not masked out by
        ''' DisableButtonMask are handled.
        ''' </summary>
        Protected Overrides Sub OnMouseDown(ByVal x As Integer, ByVal y As Integer, ByVal Button As System.Windows.Forms.MouseButtons)
            ' If every bit of the pressed button is in the item's mask, the press is ignored
            ' entirely.
            If (CInt(Button) And Not Item.DisableButtonMask) = 0 Then Exit Sub

            Dim AdditionalButtonClick As Boolean = False
            Dim ItemMeasurement As ControlMeasurement = Skin.ControlSkin.GetMenuItemMeasurment(Item.SubStyle, m_Bar.DefaultItemSubStyle)
            ' Only a left press can hit the additional button. A right press over it falls through
            ' to the popup or to Click.
            If Item.ShowAdditionalButton AndAlso Button = MouseButtons.Left Then
                Dim AdditionalButtonRect As Rectangle
                If Item.AllowDropDown AndAlso Item.HasChildren Then
                    AdditionalButtonRect = New Rectangle(Size.Width - m_DropDownIconWidth - m_AdditionalButtonWidth, 0, m_AdditionalButtonWidth, Size.Height)
                Else
                    ' Without a drop-down, the clickable zone also takes in the right padding, so
                    ' it is wider than the painted button.
                    AdditionalButtonRect = New Rectangle(Size.Width - m_AdditionalButtonWidth - ItemMeasurement.Padding.Right, 0, m_AdditionalButtonWidth + ItemMeasurement.Padding.Right, Size.Height)
                End If
                If AdditionalButtonRect.Contains(x, y) Then AdditionalButtonClick = True
            End If

            If Item.AllowDropDown AndAlso Item.HasChildren AndAlso Not AdditionalButtonClick Then
                ' Items whose FullKey starts with "Actions" only open a popup when their menu
                ' collection holds that key.
                If Not Item.FullKey.StartsWith("Actions") OrElse Item.m_Menus.KeyExists(Item.FullKey) Then

                    Dim BoxX As Integer = Bar.Rect.X + Position.X - 1
                    Dim BoxY As Integer = Bar.Rect.Y + Position.Y + Size.Height + 1
                    Dim WindowSize As Rectangle
                    ' The popup is placed at the left of the item's box rectangle, one pixel below
                    ' it plus the container's page-rows height, and converted to screen
                    ' coordinates.
                    WindowSize = GetBoxRectangle()
                    BoxY = WindowSize.Y + WindowSize.Height + Bar.Container.PageRowsAreaHeight + 1
                    BoxX = WindowSize.X
                    Item.ShowPopUp(Item, Bar.Container.Box.PointToScreen(New Point(BoxX, BoxY)))
                End If
            Else
                If Item.ShowAdditionalButton Then
                    If AdditionalButtonClick Then
                        ' A disabled item swallows clicks on its additional button.
                        If Item.Enabled Then
                            Dim E As CheckBoxMenuItem.AdditionalButtonClick
                            E = New CheckBoxMenuItem.AdditionalButtonClick(Item.Key, Button)
                            ' Listeners on the container get the first chance to handle the event;
                            ' only if none sets Handled does the item's own
                            ' AdditionalButtonClicked run.
                            Bar.Container.RaiseControlEvent(Bar, E)
                            If Not E.Handled Then
                                AdditionalButtonClicked()
                            End If
                        End If


                    Else
                        Click(Button)

                    End If
                Else
                    Click(Button)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Any property change triggers a bar relayout. A caption change is the exception: it only
        ''' does so when this item's caption is actually shown.
        ''' </summary>
        Protected Overrides Sub OnItemPropertyChanged(ByVal PropertyName As String)
            Select Case PropertyName
                Case "CurrentCaption"
                    If m_Bar.DrawCaptions = ToolBar.DrawCaptionStyle.All OrElse _
                            (m_Bar.DrawCaptions = ToolBar.DrawCaptionStyle.Particular AndAlso m_DrawCaption) Then

                        m_Bar.Rearrange()
                    End If
                Case Else
                    m_Bar.Rearrange()
            End Select
        End Sub

        ''' <summary>
        ''' Only web exports write anything; other context types and a missing context produce no
        ''' output.
        ''' </summary>
        Protected Overridable Sub OnExportLayout(ByVal tw As XmlTextWriter, ByVal Context As ExportContext)
            If Context Is Nothing Then Exit Sub
            Select Case Context.Type
                Case ExportContext.ExportType.Web : Item.ExportLayout(tw, Context, m_DrawCaption)
            End Select
        End Sub
        Public Overridable Sub ExportLayout(ByVal tw As XmlTextWriter, ByVal Context As ExportContext)
            If Context Is Nothing Then Exit Sub
            OnExportLayout(tw, Context)
        End Sub

        ''' <summary>
        ''' The item's rectangle in box coordinates, pushed down by the bar's item and upper
        ''' borders. OnMouseDown anchors its popup to it, and subclasses may override it to move the
        ''' popup.
        ''' </summary>
        Protected Overridable Function GetBoxRectangle() As Rectangle
            Return New Rectangle(Bar.Rect.X + Position.X, Bar.Rect.Y + Position.Y + Bar.ItemUpperBorder + Bar.UpperBoarder, Size.Width, Size.Height)
        End Function

    End Class

    Friend Class InfoBody
        Inherits BarBody


        ''' <summary>
        ''' The widest width used so far; OnSetSize never returns less than this, so the item never
        ''' shrinks.
        ''' </summary>
        Private m_MaxWidth As Integer = 0
        ''' <summary>
        ''' A separate field that holds the same bar as the base class's m_Bar.
        ''' </summary>
        Private m_Bar As SimpleToolBar
        Private m_TextOffset As Integer = 2


        Private m_ForeColor As Color = Color.Black


        Friend Sub New(ByVal Item As InfoMenuItem, ByVal Bar As SimpleToolBar)
            MyBase.New(Item, Bar)
            m_Bar = Bar

        End Sub
        ''' <summary>
        ''' Falls back to the skin font when the item has none.
        ''' </summary>
        Public ReadOnly Property Font() As Font
            Get
                If CType(Item, InfoMenuItem).Font IsNot Nothing Then
                    Return CType(Item, InfoMenuItem).Font
                Else
                    Return Skin.ControlSkin.Font
                End If
            End Get
        End Property

        Public ReadOnly Property ForeColor() As Color
            Get
                ' An empty item colour means "not set", so black is used.
                If Not CType(Item, InfoMenuItem).ForeColor.IsEmpty Then
                    Return CType(Item, InfoMenuItem).ForeColor
                End If
                Return m_ForeColor
            End Get
        End Property


        Protected Overrides Sub OnDispose()
            ' Any error raised by the base disposal is ignored.
            On Error Resume Next
            MyBase.OnDispose()
        End Sub


        ''' <summary>
        ''' Width is the largest of the item's configured size, the caption width plus one, and the
        ''' previous widest. Example: size 50 and caption 70 give 71; a later caption of 30 still
        ''' gives 71. Vertical items swap width and height.
        ''' </summary>
        Protected Overrides Sub OnSetSize(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal MaxSize As System.Drawing.Size)
            Dim Width As Integer = CType(Item, InfoMenuItem).Size
            ' The font is set first so that GetTextWidth measures with the font that will be
            ' drawn.
            Draw.Font = Font
            Dim TextWidth As Integer = CInt(Draw.GetTextWidth(Item.CurrentCaption))

            Width = Math.Max(Math.Max(Width, TextWidth + 1), m_MaxWidth)
            m_MaxWidth = Width
            If Not Vertical Then
                Size = New Size(Width, Skin.ControlSkin.MenuItemHeight)

            Else
                Size = New Size(Skin.ControlSkin.MenuItemHeight, Width)
            End If
        End Sub


        Protected Overrides Sub OnRefresh(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal Hover As Boolean, ByVal Pressing As Boolean, ByVal Pressed As Boolean)

            ' Only horizontal items paint, drawing caption and picture with a zero state and the
            ' item's own horizontal alignment. Vertical items paint nothing here.
            If Not Vertical Then
                Skin.ControlSkin.DrawTextAndImage(Draw, New Rectangle(0, 0, Size.Width, Size.Height), 0, Item.CurrentCaption, PictureKey, New TextRenderInfo(CType(CType(Item, InfoMenuItem).Alignment, Global.OblaTec.BW2Browser.Skin.TextAlignment), Global.OblaTec.BW2Browser.Skin.TextAlignment.Center, StringTrimming.EllipsisCharacter), Nothing)
            End If
        End Sub

        Protected Overrides Sub OnItemPropertyChanged(ByVal PropertyName As String)
            Select Case PropertyName
                ' Only caption, picture and size changes trigger a relayout; all other property
                ' changes are ignored.
                Case "CurrentCaption", "PictureChanged", "Size"
                    Bar.Rearrange()
            End Select
        End Sub


    End Class



End Namespace
