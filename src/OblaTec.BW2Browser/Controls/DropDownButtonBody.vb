' A split toolbar button body: the main part clicks the item's current button item, and the right
' m_DropDownIconWidth strip opens a popup MenuBar filled with the item's drop-down items. Each
' path first raises a Before control event on the container, letting a handler replace the
' selection or items or veto the action. A pick from the popup arrives in m_DropDown_OnClick,
' which sets SelectedItem and ButtonItem, so the main part then draws that item's picture and
' caption and the tooltip follows it. The one popup is created in the constructor, refilled for
' each opening and cleared in OnDispose.
Option Strict On

Imports System.Drawing
Imports System.Windows.Forms
Imports OblaTec.BW2Browser.Skin
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Forms

Namespace Controls

    Friend Class DropDownButtonBody
        Inherits BarBody

        Private m_Bar As ToolBar
        Private WithEvents m_DropDown As MenuBar
        Private m_HoverRectangle As Rectangle
        Private m_TextOffset As Integer = 2
        Private m_SpaceBetween As Integer = 4
        Private m_MaxWidth As Integer = 0
        ''' <summary>
        ''' Width of the arrow strip; sizing, hover, state splitting and hit testing must all use
        ''' the same value.
        ''' </summary>
        Private m_DropDownIconWidth As Integer = 10
        ''' <summary>
        ''' Fixed when the body is built: at Zoom 1.5 this is 24. Reserved in the width only when
        ''' PictureKey is set.
        ''' </summary>
        Private m_IconSize As Integer = CInt(16 * Skin.ControlSkin.Zoom)

        Friend Sub New(ByVal Item As DropDownButtonMenuItem, ByVal Bar As SimpleToolBar)
            MyBase.New(Item, Bar)
            m_DropDown = New MenuBar()
            m_Bar = Bar
            m_HoverRectangle = New Rectangle(Position, Size)
        End Sub

        Protected Overrides Sub OnDispose()
            m_DropDown.Clear()
            m_DropDown = Nothing
            MyBase.OnDispose()
        End Sub

        ''' <summary>
        ''' Width is max(Item.Size, text width) plus icon and arrow; without a caption the text
        ''' width is only the spacing. With Item.Size 0, a 40 px caption and a picture at zoom 1
        ''' this gives 44 + 16 + 10 = 70.
        ''' </summary>
        Protected Overrides Sub OnSetSize(ByVal Draw As Forms.Drawing, ByVal MaxSize As Size)
            Dim borderWidth As Integer = Item.Size
            Dim drawCaption As Boolean = False
            If (Bar.DrawCaptions = ToolBar.DrawCaptionStyle.All OrElse ((Bar.DrawCaptions = ToolBar.DrawCaptionStyle.Particular) AndAlso m_DrawCaption)) Then
                drawCaption = (Item.m_CurrentCaption <> "")
            End If
            Dim textWidth As Integer = m_SpaceBetween
            ' Set before GetTextWidth so the caption is measured in the skin font.
            Draw.Font = Skin.ControlSkin.Font
            If drawCaption Then
                textWidth = CInt(Draw.GetTextWidth(Item.m_CurrentCaption) + m_SpaceBetween)
            End If
            Dim iconWidth As Integer = 0
            If PictureKey IsNot Nothing Then
                iconWidth = m_IconSize
            End If
            borderWidth = Math.Max(borderWidth, textWidth)
            m_MaxWidth = borderWidth
            If (Not Vertical) Then
                Size = New Size(borderWidth + iconWidth + m_DropDownIconWidth, Skin.ControlSkin.MenuItemHeight)
            Else
                Size = New Size(Skin.ControlSkin.MenuItemHeight, borderWidth + iconWidth + m_DropDownIconWidth)
            End If
        End Sub


        Protected Overrides Sub OnRefresh(ByVal Draw As Forms.Drawing, ByVal Hover As Boolean, ByVal Pressing As Boolean, ByVal Pressed As Boolean)

            Dim buttonState As ControlState
            ' Read once and used both to pick the hovered half and to split the press states
            ' below.
            Dim x As Integer = Me(Cursor.Position)
            If Not Item.Enabled OrElse Not m_Bar.Enabled Then
                Pressing = False
                Hover = False
                Pressed = False
            End If

            If Hover Then
                buttonState = ControlState.Hover
                If (Pressing Or Pressed) Then
                    buttonState = (buttonState Or ControlState.Pressing) Or ControlState.Pressed
                End If
                ' Only the half under the cursor gets the hover background: the arrow strip or the
                ' main part.
                If x > Size.Width - m_DropDownIconWidth Then
                    m_HoverRectangle = New Rectangle(New Point(Size.Width - m_DropDownIconWidth, 0), New Size(m_DropDownIconWidth, Size.Height))
                Else
                    m_HoverRectangle = New Rectangle(Nothing, New Size(Size.Width - m_DropDownIconWidth, Size.Height))
                End If

                Skin.ControlSkin.DrawMenuItemBackground(Draw, m_HoverRectangle, Item.SubStyle, m_Bar.DefaultItemSubStyle, buttonState)

                ' The border covers the whole body, with the coordinates of a vertical line at the
                ' arrow boundary from top to bottom.
                Skin.ControlSkin.DrawMenuItemBorder(Draw, New Rectangle(Nothing, Size), Size.Width - m_DropDownIconWidth, 0, Size.Width - m_DropDownIconWidth, Size.Height, Item.SubStyle, m_Bar.DefaultItemSubStyle, ControlState.Hover)

            End If
            If Not Item.Enabled OrElse Not m_Bar.Enabled Then
                buttonState = (buttonState Or ControlState.Disabled)
            End If

            ' Copied before the selected-item check, so a disabled selected item greys only the
            ' main part, not the arrow.
            Dim dropDownIconState As ControlState = buttonState
            ' Runs when either the item or the bar is enabled.
            If (Item.Enabled OrElse m_Bar.Enabled) Then
                Dim itm As DropDownButtonMenuItem = CType(Item, DropDownButtonMenuItem)
                If itm.SelectedItem IsNot Nothing Then
                    If Not itm.SelectedItem.Enabled Then
                        buttonState = (buttonState Or ControlState.Disabled)
                    End If
                End If
            End If
            ' With the cursor in the arrow strip the press flags are removed from the arrow's
            ' state; otherwise they are removed from the main part's state.
            If (x > (Size.Width - m_DropDownIconWidth)) Then
                dropDownIconState = ((dropDownIconState And Not ControlState.Pressing) And Not ControlState.Pressed)
            Else
                buttonState = ((buttonState And Not ControlState.Pressing) And Not ControlState.Pressed)
            End If


            Dim drawCaption As Boolean = False
            If (Bar.DrawCaptions = ToolBar.DrawCaptionStyle.All OrElse ((Bar.DrawCaptions = ToolBar.DrawCaptionStyle.Particular) AndAlso m_DrawCaption)) Then
                drawCaption = (Item.m_CurrentCaption <> "")
            End If

            ' The main part shows the button item's picture and caption, falling back to
            ' EmptyIconKey and no caption when there is no button item or its picture ID is empty.
            Dim itm1 As Tools.MenuItem = CType(Item, DropDownButtonMenuItem).ButtonItem

            Dim buttonIconKey As String = CType(Item, DropDownButtonMenuItem).EmptyIconKey
            Dim buttonCaption As String = ""

            If Not itm1 Is Nothing Then
                Dim itemIconKey As String = itm1.m_PictureID
                If itemIconKey <> "" Then
                    buttonIconKey = itemIconKey
                End If
                buttonCaption = itm1.m_CurrentCaption
            End If

            Try

                ' Whether text is drawn depends on this item's own caption, but the text drawn is
                ' the button item's caption.
                If drawCaption Then
                    Skin.ControlSkin.DrawTextAndImage(Draw, New Rectangle(Nothing, Me.Size), buttonState, buttonCaption, buttonIconKey, New TextRenderInfo(Global.OblaTec.BW2Browser.Skin.TextAlignment.Left, Global.OblaTec.BW2Browser.Skin.TextAlignment.Center, StringTrimming.EllipsisCharacter), Nothing)
                Else
                    Skin.ControlSkin.DrawImage(Draw, New Rectangle(Nothing, Size), buttonIconKey, buttonState, New IconInfo(IconAlignment.Left, IconAlignment.Center))
                End If
            Catch
            End Try

            Try
                Skin.ControlSkin.DrawImage(Draw, New Rectangle(Size.Width - m_DropDownIconWidth, 0, Size.Width - m_DropDownIconWidth, Size.Height), "DropDownToolBarButton", dropDownIconState, New IconInfo(IconAlignment.Left, IconAlignment.Center))
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' In the main area only the left button acts; in the arrow strip any button opens the
        ''' popup.
        ''' </summary>
        Protected Overrides Sub OnMouseDown(x As Integer, y As Integer, Button As MouseButtons)
            Dim itemRectangle As Rectangle = New Rectangle(0, 0, Size.Width - m_DropDownIconWidth, Me.Size.Height)
            Dim itm As DropDownButtonMenuItem = CType(Item, DropDownButtonMenuItem)

            If itemRectangle.Contains(x, y) Then
                If Button = MouseButtons.Left Then
                    Dim args As New DropDownButtonMenuItem.BeforeButtonClick
                    args.MenuItemName = itm.Key
                    args.SelectedItem = itm.SelectedItem
                    Bar.Container.RaiseControlEvent(Bar, args)
                    ' When handled, SelectedItem takes the handler's value even if AllowClick
                    ' vetoes the click.
                    If args.Handled Then
                        itm.SelectedItem = args.SelectedItem
                        If args.AllowClick Then
                            itm.Click(MouseButtons.Left)
                        End If
                    Else
                        itm.Click(MouseButtons.Left)
                    End If
                End If
            Else
                ' Without drop-down items no event is raised and no popup opens.
                If itm.DropDownItems IsNot Nothing Then
                    Dim dropDownItems() As Tools.MenuItem = itm.DropDownItems

                    Dim args As New DropDownButtonMenuItem.BeforeShowDropdown
                    args.MenuItemName = itm.Key
                    args.DropDownItems = dropDownItems
                    Bar.Container.RaiseControlEvent(Bar, args)
                    If args.Handled Then
                        dropDownItems = args.DropDownItems
                    End If

                    ' The popup is reused, so it is cleared first to keep items from piling up
                    ' across openings.
                    m_DropDown.Clear()
                    m_DropDown.Add(dropDownItems)

                    Dim x0 = (Bar.Rect.X + Position.X)
                    Dim y0 = (Bar.Rect.Y + Position.Y + Size.Height + 4)

                    Dim _rectBox As Rectangle = GetBoxRectangle()

                    ' The popup opens at the left edge of the box rectangle, one pixel below its
                    ' bottom and shifted down by PageRowsAreaHeight, converted to screen
                    ' coordinates through the container box.
                    y0 = _rectBox.Y + _rectBox.Height + 1 + Bar.Container.PageRowsAreaHeight

                    x0 = _rectBox.X
                    m_DropDown.ShowPopUp(Bar.Container.Box.PointToScreen(New Point(x0, y0)))
                End If
            End If
        End Sub

        ''' <summary>
        ''' The clicked item is proposed as both SelectedItem and ButtonItem. Handled with
        ''' AllowClick takes the handler's values; handled without it drops the pick; unhandled
        ''' takes the clicked item. An accepted pick updates the tooltip from ButtonItem, redraws
        ''' and clicks the item with the same mouse button.
        ''' </summary>
        Private Sub m_DropDown_OnClick(sender As Tools.MenuItem, Button As MouseButtons) Handles m_DropDown.OnClick
            Dim itm As DropDownButtonMenuItem = CType(Item, DropDownButtonMenuItem)
            Dim accept As Boolean = False
            Dim args As New DropDownButtonMenuItem.BeforeDropDownClick
            args.MenuItemName = itm.Key
            args.SelectedItem = sender
            args.ButtonItem = sender
            Bar.Container.RaiseControlEvent(Bar, args)
            If args.Handled Then
                If args.AllowClick Then
                    accept = True
                    itm.SelectedItem = args.SelectedItem
                    itm.ButtonItem = args.ButtonItem
                End If
            Else
                accept = True
                itm.SelectedItem = sender
                itm.ButtonItem = sender
            End If

            If accept Then
                If itm.ButtonItem IsNot Nothing Then
                    Item.SetToolTipTextKey(itm.ButtonItem.CurrentToolTipText)
                End If
                Bar.Refresh()
                Item.Click(Button)
            End If
        End Sub

    End Class


End Namespace
