' Three toolbar bodies size, paint and handle clicks for a color picker item, a progress item and
' a menu button item on a SimpleToolBar. Each one overrides OnSetSize to work out Size from the
' item's Size, its measured caption and the skin's MenuItemHeight, swapping width and height when
' Vertical. Each one overrides OnRefresh to build a ControlState from the hover and press flags
' and paint through Skin.ControlSkin. The color picker keeps its open dropdown in Bar.m_DropDown
' and raises events through Bar.Container so handlers can change or veto the color before and
' after a pick. The progress and menu button bodies remember their widest autosized width in
' m_MaxWidth so the width does not shrink between sizing passes.
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Skin
Imports OblaTec.BW2Browser.Tools
Imports System.Drawing
Imports System.Windows.Forms

Namespace Controls


#Region "Implementation"

    Class ColorPickerBody
        Inherits BarBody

        ''' <summary>
        ''' Shared width of the dropdown arrow strip at the right edge, so every color picker body
        ''' uses the same value; it is also added to the autosized width.
        ''' </summary>
        Friend Shared ButtonSize As Integer = 10

        ''' <summary>
        ''' Shared gap added to the autosized width beside ButtonSize.
        ''' </summary>
        Friend Shared SpaceBetween As Integer = 4

        ''' <summary>
        ''' Holds the same bar as the base, typed as ToolBar so Enabled and DefaultItemSubStyle can
        ''' be read.
        ''' </summary>
        Private WithEvents m_Bar As ToolBar

        ''' <summary>
        ''' Starts as the body's full bounds and is reset on each hovered repaint to the right-hand
        ''' strip ButtonSize wide.
        ''' </summary>
        Private m_HoverRectangle As Rectangle
        ''' <summary>
        ''' Initializes a new instance of the <see cref="ColorPickerBody" /> class.
        ''' </summary>
        ''' <param name="Item"></param>
        ''' <param name="Bar"></param>
        Friend Sub New(ByVal Item As ColorPickerMenuItem, ByVal Bar As SimpleToolBar)
            MyBase.New(Item, Bar)
            m_Bar = Bar
            m_HoverRectangle = New Rectangle(Position, Size)
        End Sub

        Protected Overrides Sub OnDispose()

            MyBase.OnDispose()
        End Sub

        Protected Overrides Sub OnSetSize(ByVal Draw As Drawing, ByVal MaxSize As Size)

            ' Item.Size acts as the minimum width; autosize can only widen it.
            Dim ItemWidth As Integer = Item.Size

            'Compute autosize
            If Item.AutoSize Then
                ' Example: a caption 50 px wide gives 50 + 10 + 4 = 64, so an item with Size 40
                ' becomes 64 wide.
                Dim AutoSize As Integer = Me.Skin.ControlSkin.MeasureString(Draw.GetGraphics(), Item.m_CurrentCaption).Width
                AutoSize += ButtonSize + SpaceBetween
                ItemWidth = Math.Max(ItemWidth, AutoSize)
            End If

            If Vertical = False Then
                Size = New Size(ItemWidth, Me.Skin.ControlSkin.MenuItemHeight)
            Else
                Size = New Size(Me.Skin.ControlSkin.MenuItemHeight, ItemWidth)
            End If
        End Sub

        Protected Overrides Sub OnRefresh(ByVal Draw As Drawing, ByVal Hover As Boolean, ByVal Pressing As Boolean, ByVal Pressed As Boolean)

            ' A disabled item or bar clears all flags so no hover or press styling is drawn, and
            ' the disabled overlay is applied at the end.
            If Item.Enabled = False OrElse m_Bar.Enabled = False Then
                Pressing = False
                Hover = False
                Pressed = False
            End If

            ' When not hovered, State stays at its default zero value and neither background nor
            ' border is drawn.
            Dim State As ControlState
            If Hover Then
                State = ControlState.Hover
                If Pressing Or Pressed Then
                    State = State Or ControlState.Pressing Or ControlState.Pressed
                End If

                'Set Hover rectangle to dropdown
                m_HoverRectangle = New Rectangle(New Point(Size.Width - ButtonSize, 0), New Size(ButtonSize, Size.Height))

                Me.Skin.ControlSkin.DrawMenuItemBackground(Draw, New Rectangle(New Point(0, 0), Size), Item.SubStyle, m_Bar.DefaultItemSubStyle, State)
                ' The border includes a vertical divider at Width - ButtonSize that separates the
                ' caption from the dropdown arrow.
                Me.Skin.ControlSkin.DrawMenuItemBorder(Draw, New Rectangle(New Point(0, 0), Size), Size.Width - ButtonSize, 0, Size.Width - ButtonSize, Size.Height, Item.SubStyle, m_Bar.DefaultItemSubStyle, State)

            End If

            ' The caption is always drawn with state 0 and no image, whatever the hover state.
            Me.Skin.ControlSkin.DrawTextAndImage(Draw, New Rectangle(New Point(0, 0), Size), 0, Item.CurrentCaption, Nothing, New TextRenderInfo(Global.OblaTec.BW2Browser.Skin.TextAlignment.Left, Global.OblaTec.BW2Browser.Skin.TextAlignment.Center, StringTrimming.EllipsisCharacter), Nothing)
            'Draw the button
            Try
                ' Any exception from drawing the arrow image is swallowed so the rest of the
                ' repaint still happens.
                Me.Skin.ControlSkin.DrawImage(Draw, New Rectangle(Size.Width - ButtonSize, 0, ButtonSize, Size.Height), "DropDownToolBarButton", State, New IconInfo(IconAlignment.Center, IconAlignment.Center))
            Catch
            End Try
            ' The disabled background is painted last, over caption and arrow.
            If Item.Enabled = False OrElse m_Bar.Enabled = False Then
                Me.Skin.ControlSkin.DrawMenuItemBackground(Draw, New Rectangle(New Point(0, 0), Size), Item.SubStyle, m_Bar.DefaultItemSubStyle, ControlState.Disabled)
            End If
        End Sub

        Protected Overrides Sub OnMouseDown(ByVal x As Integer, ByVal y As Integer, ByVal Button As MouseButtons)

            ' A click while a dropdown is open only closes it and clears the reference, so a
            ' second click toggles the dropdown instead of reopening it.
            If (Bar.m_DropDown IsNot Nothing) AndAlso (Bar.m_DropDown.Active = True) Then
                Bar.m_DropDown.Hide()
                Bar.m_DropDown = Nothing
                Return
            End If

            ' The hit rectangle is the whole body, so a click anywhere opens the dropdown, not
            ' just a click on the arrow strip.
            Dim Rect As New Rectangle(New Point(0, 0), Size)            'Retrieve the dropdown rectangle
            If Rect.Contains(x, y) Then

                Dim AllowClick As Boolean = True
                Dim SelectedColor As Color = CType(Item, ColorPickerMenuItem).SelectedColor
                ' Handlers can replace the initial color or cancel the dropdown; their values are
                ' used only when they set Handled.
                Dim e As New ColorPickerMenuItem.BeforeShowDropdown With {.MenuItemName = Item.Key, .SelectedColor = SelectedColor}
                Bar.Container.RaiseControlEvent(Bar, e)
                If e.Handled Then
                    SelectedColor = e.SelectedColor
                    AllowClick = e.AllowClick
                End If

                If AllowClick Then
                    Bar.m_DropDown = New Tools.DropDown
                    ' The dropdown is anchored at the bar's origin plus this body's offset, e.g.
                    ' Bar.Rect.X 100 and Position.X 30 give X 130.
                    Bar.m_DropDown.ShowColorDropDown(Bar.Container, New Rectangle(Bar.Rect.X + Me.Position.X, Bar.Rect.Y + Me.Position.Y, Size.Width, Size.Height), SelectedColor, Nothing)
                End If
            End If
        End Sub

        Protected Overrides Sub OnDropDownClicked(ByVal sender As DropDown, ByVal value As Object)
            ' A dropdown closed without a choice reports Nothing and leaves the color unchanged.
            If value Is Nothing Then
                Return
            End If
            Dim SelectedColor As Color = CType(value, Color)
            Dim b As ColorPickerMenuItem = CType(Me.Item, ColorPickerMenuItem)
            ' Colors are compared by ARGB, so picking the color already selected raises no events,
            ' even when the two Color values were created differently.
            If b.SelectedColor.ToArgb <> SelectedColor.ToArgb Then
                Dim OkToProceed As Boolean = False
                ' When a handler sets Handled, its AllowClick decides and its SelectedColor
                ' replaces the picked one; an unhandled event accepts the picked color as is.
                Dim e As New ColorPickerMenuItem.BeforeClick With {.MenuItemName = b.Key, .SelectedColor = SelectedColor}
                Bar.Container.RaiseControlEvent(Bar, e)

                If e.Handled Then
                    If e.AllowClick Then
                        OkToProceed = True
                        b.SelectedColor = e.SelectedColor
                    End If
                Else
                    OkToProceed = True
                    b.SelectedColor = CType(value, Color)
                End If
                If OkToProceed Then
                    'Propagate the event
                    Dim e2 As New ColorPickerMenuItem.AfterClick With {.MenuItemName = b.Key, .SelectedColor = b.SelectedColor}
                    Bar.Container.RaiseControlEvent(Bar, e2)
                    Me.Item.SetToolTipTextKey(b.SelectedColor.ToString())
                    Bar.Refresh()
                End If
            End If
        End Sub

    End Class
    Friend Class ProgressBody
        Inherits BarBody
        ''' <summary>
        ''' Thickness used when AutoSize is off, in place of the skin's MenuItemHeight.
        ''' </summary>
        Private m_DefaultSize As Integer = 16
        ''' <summary>
        ''' Declared WithEvents so m_Item_PercentChanged is wired to the item.
        ''' </summary>
        Private WithEvents m_Item As ProgressMenuItem
        ''' <summary>
        ''' Widest width reached so far; with AutoSize on, later passes never go below it.
        ''' </summary>
        Private m_MaxWidth As Integer = 0
        ''' <summary>
        ''' Initializes a new instance of the <see cref="ProgressBody" /> class.
        ''' </summary>
        ''' <param name="Item"></param>
        ''' <param name="Bar"></param>
        Friend Sub New(ByVal Item As ProgressMenuItem, ByVal Bar As SimpleToolBar)
            MyBase.New(Item, Bar)
            m_Item = Item

        End Sub

        Protected Overrides Sub OnDispose()

            MyBase.OnDispose()
        End Sub

        Protected Overrides Sub OnSetSize(ByVal Draw As Drawing, ByVal MaxSize As Size)
            If Item.AutoSize Then
                Dim ItemWidth As Integer = Item.Size
                Dim AutoSize As Integer = Me.Skin.ControlSkin.MeasureString(Draw.GetGraphics(), Item.m_CurrentCaption).Width
                ' Example: Item.Size 80, caption 60 and an earlier width of 100 keep the width at
                ' 100.
                ItemWidth = Math.Max(Math.Max(ItemWidth, AutoSize), m_MaxWidth)
                m_MaxWidth = ItemWidth
                If Vertical = False Then
                    Size = New Size(ItemWidth, Me.Skin.ControlSkin.MenuItemHeight)
                Else
                    Size = New Size(Me.Skin.ControlSkin.MenuItemHeight, ItemWidth)
                End If
            Else
                If Vertical = False Then
                    Size = New Size(m_Item.Size, m_DefaultSize)
                Else
                    Size = New Size(m_DefaultSize, m_Item.Size)
                End If
                ' Turning AutoSize off resets the remembered width to Item.Size, so a later
                ' autosize pass starts from that value.
                m_MaxWidth = m_Item.Size
            End If
        End Sub

        Protected Overrides Sub OnRefresh(ByVal Draw As Drawing, ByVal Hover As Boolean, ByVal Pressing As Boolean, ByVal Pressed As Boolean)
            ' Only the horizontal layout is painted; a vertical progress body draws nothing.
            If Vertical = False Then
                'Ensure the graphics will consider both colors
                Dim MyForeColor As Color = Draw.BackColor
                Draw.BackColor = m_Item.Color

                'Draw the progress
                Dim State As ControlState = 0
                If m_Item.Enabled Then
                    State = ControlState.Enabled
                    If Hover Then
                        State = State Or ControlState.Hover
                        If Pressing Or Pressed Then
                            State = State Or ControlState.Pressed Or ControlState.Pressing
                        Else
                            State = State Or ControlState.Focus
                        End If
                    ElseIf Pressed Then
                        State = State Or ControlState.Pressed
                    End If
                End If
                Skin.ControlSkin.DrawProgress(Draw, New Rectangle(0, 0, Size.Width, Size.Height), m_Item.Percent, m_Item.CurrentCaption, State, m_Item.SubStyle)

                'Retrieve the client color
                Draw.BackColor = MyForeColor
            End If
        End Sub

        Protected Overrides Sub OnItemPropertyChanged(ByVal PropertyName As String)
            Select Case PropertyName
                ' A caption or color change can alter the width, so the bar is re-arranged before
                ' repainting; other property names are ignored here.
                Case "CurrentCaption", "Color"
                    Me.Bar.Arrange()
                    Me.Bar.Refresh()
            End Select
        End Sub

        Private Sub m_Item_PercentChanged() Handles m_Item.PercentChanged
            ' Percent does not affect size, so a repaint alone is enough.
            Me.Bar.Refresh()
        End Sub

    End Class
    
    Friend Class MenuButtonBody
        Inherits BarBody

        Private m_TextOffset As Integer = 2
        Private m_SpaceBetween As Integer = 4
        Private m_MaxWidth As Integer = 0
        ''' <summary>
        ''' Width of the arrow strip used when AdjustToMaxWidth is on.
        ''' </summary>
        Private m_DropDownIconWidth As Integer = 10
        ''' <summary>
        ''' Scaled by the skin zoom when the body is constructed.
        ''' </summary>
        Private m_IconSize As Integer = 16 * Skin.ControlSkin.Zoom

        ''' <summary>
        ''' Initializes a new instance of the <see cref="MenuButtonBody" /> class.
        ''' </summary>
        ''' <param name="Item"></param>
        ''' <param name="Bar"></param>
        Friend Sub New(ByVal Item As Tools.MenuItem, ByVal Bar As SimpleToolBar)
            MyBase.New(Item, Bar)
        End Sub

        Protected Overrides Sub OnDispose()

            MyBase.OnDispose()
        End Sub

        Protected Overrides Sub OnSetSize(ByVal Draw As Drawing, ByVal MaxSize As Size)
            Dim ItemWidth As Integer = Item.Size
            Dim HasCaption As Boolean = False
            ' A caption counts only when the bar draws all captions, or draws particular ones and
            ' m_DrawCaption is set; an empty caption counts as none.
            If (Bar.DrawCaptions = ToolBar.DrawCaptionStyle.All OrElse (Bar.DrawCaptions = ToolBar.DrawCaptionStyle.Particular AndAlso m_DrawCaption)) Then
                HasCaption = (Item.m_CurrentCaption <> "")
            End If

            ' With no caption, the autosized width is only the spacing.
            Dim AutoSize As Integer = m_SpaceBetween
            Draw.Font = Skin.ControlSkin.Font
            If HasCaption Then
                AutoSize = Draw.GetTextWidth(Item.m_CurrentCaption) + m_TextOffset + m_SpaceBetween
            End If
            Dim ImageWidth As Integer = 0
            If PictureKey IsNot Nothing Then
                ImageWidth = m_IconSize
            End If

            ' With AdjustToMaxWidth the width keeps the largest value reached; otherwise it
            ' follows the current caption.
            If CType(Item, MenuButtonMenuItem).AdjustToMaxWidth = True Then
                ItemWidth = Math.Max(Math.Max(ItemWidth, AutoSize), m_MaxWidth)
            Else
                ItemWidth = Math.Max(ItemWidth, AutoSize)
            End If
            m_MaxWidth = ItemWidth
            If Vertical = False Then
                ' Horizontally a fixed 10 px is added for the arrow. Example: a caption 40 px wide
                ' gives 40 + 2 + 4 = 46, and a 16 px icon gives 46 + 16 + 10 = 72. Vertically the
                ' 10 px is not added.
                Size = New Size(ItemWidth + ImageWidth + 10, Me.Skin.ControlSkin.MenuItemHeight)
            Else
                Size = New Size(Me.Skin.ControlSkin.MenuItemHeight, ItemWidth + ImageWidth)
            End If
        End Sub

        Protected Overrides Sub OnRefresh(ByVal Draw As Drawing, ByVal Hover As Boolean, ByVal Pressing As Boolean, ByVal Pressed As Boolean)

            If Item.Enabled = False OrElse Bar.Enabled = False Then
                Pressing = False
                Hover = False
                Pressed = False
            End If

            Dim State As ControlState
            Dim AdjustToMaxWidth As Boolean = CType(Item, MenuButtonMenuItem).AdjustToMaxWidth
            Dim HasCaption As Boolean = False
            If (Bar.DrawCaptions = ToolBar.DrawCaptionStyle.All OrElse (Bar.DrawCaptions = ToolBar.DrawCaptionStyle.Particular AndAlso m_DrawCaption)) Then
                HasCaption = (Item.m_CurrentCaption <> "")
            End If

            ' Recomputes the same AutoSize and ImageWidth as OnSetSize to place the divider, so
            ' both must stay in step.
            Dim AutoSize As Integer = m_SpaceBetween
            Draw.Font = Skin.ControlSkin.Font
            If HasCaption Then
                AutoSize = Draw.GetTextWidth(Item.m_CurrentCaption) + m_TextOffset + m_SpaceBetween
            End If
            Dim ImageWidth As Integer = 0
            If PictureKey IsNot Nothing Then
                ImageWidth = m_IconSize
            End If

            If Hover Then
                State = ControlState.Hover
                If Pressing Or Pressed Then
                    State = State Or ControlState.Pressing Or ControlState.Pressed
                End If
                Me.Skin.ControlSkin.DrawMenuItemBackground(Draw, New Rectangle(New Point(0, 0), Size), Item.SubStyle, Bar.DefaultItemSubStyle, State)
                ' The divider sits at Width - 10 when AdjustToMaxWidth is on, otherwise right
                ' after the icon and caption. In the 72 px example both give 62; they differ only
                ' when the remembered width exceeds the current content. The border always uses
                ' the Hover state.
                If AdjustToMaxWidth Then
                    Me.Skin.ControlSkin.DrawMenuItemBorder(Draw, New Rectangle(New Point(0, 0), Size), Size.Width - m_DropDownIconWidth, 0, Size.Width - m_DropDownIconWidth, Size.Height, Item.SubStyle, Bar.DefaultItemSubStyle, ControlState.Hover)
                Else
                    Me.Skin.ControlSkin.DrawMenuItemBorder(Draw, New Rectangle(New Point(0, 0), Size), ImageWidth + AutoSize, 0, ImageWidth + AutoSize, Size.Height, Item.SubStyle, Bar.DefaultItemSubStyle, ControlState.Hover)
                End If

            End If
            If HasCaption Then
                Me.Skin.ControlSkin.DrawTextAndImage(Draw, New Rectangle(New Point(0, 0), Size), State, Item.m_CurrentCaption, PictureKey, New TextRenderInfo(Global.OblaTec.BW2Browser.Skin.TextAlignment.Left, Global.OblaTec.BW2Browser.Skin.TextAlignment.Center, StringTrimming.EllipsisCharacter), Nothing)
            Else
                ' With captions hidden, empty text is passed so only the picture is drawn.
                Me.Skin.ControlSkin.DrawTextAndImage(Draw, New Rectangle(New Point(0, 0), Size), State, "", PictureKey, New TextRenderInfo(Global.OblaTec.BW2Browser.Skin.TextAlignment.Left, Global.OblaTec.BW2Browser.Skin.TextAlignment.Center, StringTrimming.EllipsisCharacter), Nothing)
            End If
            ' Any exception from drawing the arrow image is swallowed so the repaint completes.
            Try
                If AdjustToMaxWidth Then
                    Me.Skin.ControlSkin.DrawImage(Draw, New Rectangle(Size.Width - m_DropDownIconWidth, 0, m_DropDownIconWidth, Size.Height), "DropDownToolBarButton", State, New IconInfo(IconAlignment.Left, IconAlignment.Center))
                Else
                    ' Without AdjustToMaxWidth, the arrow fills the space from the divider to the
                    ' right edge.
                    Me.Skin.ControlSkin.DrawImage(Draw, New Rectangle(ImageWidth + AutoSize, 0, Size.Width - ImageWidth - AutoSize, Size.Height), "DropDownToolBarButton", State, New IconInfo(IconAlignment.Left, IconAlignment.Center))
                End If

            Catch
            End Try
        End Sub

        Protected Overrides Sub OnMouseDown(ByVal x As Integer, ByVal y As Integer, ByVal Button As MouseButtons)
            ' Only the left button triggers the item's Click; other buttons are ignored.
            If (Button = MouseButtons.Left) Then
                Item.Click(MouseButtons.Left)
            End If
        End Sub

    End Class


#End Region

End Namespace
