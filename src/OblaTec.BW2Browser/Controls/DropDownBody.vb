' Draws and runs a toolbar item that shows a list's current selection beside a drop-down arrow
' button, and opens or closes the list popup on mouse down. The constructor subscribes to the
' list's SelectionChange so the bar repaints when the selection moves, and OnDispose removes that
' handler. Painting splits the body into a content area and a right-hand button strip m_ButtonSize
' pixels wide. The popup lives in Bar.m_DropDown, which is shared with the bar, so a press while
' it is active hides and clears it.
#Region "Imports"

Imports System.Drawing
Imports System.Windows.Forms
Imports System.ComponentModel
Imports OblaTec.BW2Browser.Skin
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Tools.List
Imports OblaTec.BW2Browser.Forms.Layouts
Imports OblaTec.BW2Browser.Forms.Layouts.ToolBars
Imports OblaTec.BW2Browser.Native

#End Region


Namespace Controls
''' <summary>
''' m_ButtonSize is the button strip width: 16 scaled by the skin zoom, so a zoom of 1.5 gives 24
''' pixels.
''' </summary>
Friend Class DropDownBody
    Inherits BarBody
    '##################################################################
    '#                           Vars
    '##################################################################

    Dim m_ButtonSize As Integer = 16 * Skin.ControlSkin.Zoom
    Dim m_FirstClick As Boolean = False

    '##################################################################
    '#                      Constructors
    '##################################################################

    Friend Sub New(Item As ListMenuItem, Bar As SimpleToolBar)
        MyBase.New(Item, Bar)

        ' Paired with the RemoveHandler in OnDispose, so the list stops calling back once this
        ' body is disposed.
        AddHandler Item.List.SelectionChange, AddressOf ListSelectionChange
    End Sub


    '==========================================

    Protected Overrides Sub OnDispose()
        RemoveHandler CType(Item, ListMenuItem).List.SelectionChange, AddressOf ListSelectionChange
        MyBase.OnDispose()

    End Sub

    '==========================================

    Private Sub ListSelectionChange()
        ' Only repaints when a bar is attached.
        If Bar IsNot Nothing Then Bar.InvalidateDisplay()
    End Sub

    '##################################################################
    '#                           Draw Methods
    '##################################################################

    Protected Overrides Sub OnSetSize(Draw As Drawing, MaxSize As Size)
        ' With a horizontal bar and an item Size of 120, the result is 120 by MenuItemHeight; a
        ' vertical bar swaps the two.
        If Not Vertical Then
            Size = New Size(CType(Item, ListMenuItem).Size, Skin.ControlSkin.MenuItemHeight)
        Else
            Size = New Size(Skin.ControlSkin.MenuItemHeight, CType(Item, ListMenuItem).Size)
        End If
    End Sub

    Protected Overrides Sub OnRefresh(Draw As Drawing, Hover As Boolean, Pressing As Boolean, Pressed As Boolean)
        Dim CItem As ListMenuItem = Item
        ' Fills only the content area: with a width of 120 and a 16-pixel button, that is the left
        ' 104 pixels, drawn with no state.
        Skin.ControlSkin.DrawMenuDropDownBackground(Draw, New Rectangle(New Point(), New Size(Size.Width - m_ButtonSize, Size.Height)), Item.SubStyle, Bar.DefaultItemSubStyle, Nothing)

        ' When not hovered, State keeps its default zero value, so the button, border and images
        ' draw in the plain state.
        Dim State As ControlState
        If Hover Then
            State = ControlState.Hover
            ' Either pressing or pressed sets both flags together.
            If Pressing Or Pressed Then State = State Or ControlState.Pressing Or ControlState.Pressed
            Skin.ControlSkin.DrawMenuDropDownBackground(Draw, New Rectangle(Size.Width - m_ButtonSize, 0, m_ButtonSize, Size.Height), Item.SubStyle, Bar.DefaultItemSubStyle, State)
        End If
        ' The divider line runs at x = Size.Width - m_ButtonSize, from the top down to the bottom
        ' edge minus one.
        Skin.ControlSkin.DrawMenuDropDownBorder(Draw, New Rectangle(New Point(), Size), Size.Width - m_ButtonSize, 0, Size.Width - m_ButtonSize, Size.Height - 1, Item.SubStyle, Bar.DefaultItemSubStyle, State)

        If CItem.List IsNot Nothing AndAlso CItem.List.SelectedItem IsNot Nothing Then
            If CItem.List.SelectedItem.PictureID <> "" Then
                ' Errors from drawing the picture are ignored, so the caption and arrow still
                ' paint.
                Try
                    Dim PictureID As String = CItem.List.SelectedItem.PictureID
                    If PictureID IsNot Nothing Then
                        If CItem.m_Style = DrawingStyle.ImageList Then
                            Skin.ControlSkin.DrawImage(Draw, New Rectangle(New Point(), Size), PictureID, State, New IconInfo(IconAlignment.Left, IconAlignment.Center))
                        Else
                            Skin.ControlSkin.DrawImage(Draw, New Rectangle(New Point(), Size), PictureID, State, New IconInfo(IconAlignment.Left, IconAlignment.Center))
                        End If
                    End If
                Catch
                End Try
            End If
            ' The caption appears only in IconAndTextList style, one pixel in, and is trimmed with
            ' an ellipsis to fit the content area.
            If CItem.m_Style = DrawingStyle.IconAndTextList Then
                Skin.ControlSkin.DrawTextAndImage(Draw, New Rectangle(New Point(1, 0), New Size(Size.Width - m_ButtonSize, Size.Height)), Nothing, CItem.List.SelectedItem.CurrentCaption, Nothing, New TextRenderInfo(Global.OblaTec.BW2Browser.Skin.TextAlignment.Left, Global.OblaTec.BW2Browser.Skin.TextAlignment.Center, StringTrimming.EllipsisCharacter), Nothing)
            End If
        End If

        Try
            ' The "DropDown" image is centred in the button strip, and drawing errors are ignored.
            Skin.ControlSkin.DrawImage(Draw, New Rectangle(Size.Width - m_ButtonSize, 0, m_ButtonSize, Size.Height), "DropDown", State, New IconInfo(IconAlignment.Center, IconAlignment.Center))
        Catch
        End Try

    End Sub


    '##################################################################
    '#                         MouseEvent
    '##################################################################

    Protected Overrides Sub OnMouseDown(x As Integer, y As Integer, Button As Windows.Forms.MouseButtons)
        Dim CItem As ListMenuItem = Item

        ' A second press on an open popup closes it instead of opening another one.
        If Bar.m_DropDown IsNot Nothing AndAlso Bar.m_DropDown.Active Then
            Bar.m_DropDown.Hide()
            Bar.m_DropDown = Nothing
        Else
            ' An empty list opens nothing.
            If CItem.List.Count > 0 Then
                Bar.m_DropDown = New DropDown
                ' Adding the bar's rectangle origin moves the body's bounds into container
                ' coordinates for placing the popup.
                Dim Bounds As New Rectangle(Bar.Rect.X + Position.X, Bar.Rect.Y + Position.Y, Size.Width, Size.Height)

                ' ImageList style is passed through, and every other style uses the Boolean
                ' overload.
                If CItem.m_Style = DrawingStyle.ImageList Then
                    Bar.m_DropDown.ShowListDropDown(Bar.Container, Bounds, CItem.List, DrawingStyle.ImageList)
                Else
                    Bar.m_DropDown.ShowListDropDown(Bar.Container, Bounds, CItem.List, True)
                End If

                m_FirstClick = True
            End If
        End If
    End Sub

End Class
End Namespace
