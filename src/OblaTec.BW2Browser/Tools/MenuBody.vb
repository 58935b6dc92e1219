' Draws one menu entry and handles its input. It sizes the entry from its caption, paints it
' through the skin in its checked, hover, pressing and disabled states, and turns left or right
' presses into clicks. If the wrapped item is a ListMenuItem, the constructor builds a separate
' Menus collection with a "List" parent and one checkable MenuItem per list entry. GetChildBar
' offers those entries as the submenu when no stored layout exists. The parent's OnClick marks
' list entries selected.
Imports System.Drawing
Namespace Tools
    Friend Class MenuBody
        Inherits MenuItemBody
        ''' <summary>
        ''' Starts as an empty array, so HasChildren and GetChildBar can test Length without a null
        ''' check for items that are not lists.
        ''' </summary>
        Private m_ListItems() As MenuItem = New MenuItem() {}
        ''' <summary>
        ''' WithEvents lets m_ListParent_OnClick handle this item's OnClick.
        ''' </summary>
        Private WithEvents m_ListParent As MenuItem
        Private m_Menu As BW2Menu
        Private m_Form As MenuForm
        Friend Sub New(ByVal Item As MenuItem, ByVal Menu As BW2Menu, ByVal MenuForm As MenuForm)
            MyBase.New(Item)
            m_Menu = Menu
            m_Form = MenuForm
            If TypeOf Item Is ListMenuItem Then
                AddListItems()
            End If
        End Sub
        Private Sub AddListItems()
            Dim Items As ListItems
            Dim i As Integer

            ' The List of a ListMenuItem must be a ListItems, or DirectCast throws.
            Items = DirectCast(DirectCast(Item, ListMenuItem).List, ListItems)
            Dim MenusOfForm As New Menus(Item.Menus.m_ControlDataProvider, False)

            ' An empty list gives ReDim with -1, a zero-length array, so HasChildren then depends
            ' only on Item.HasChildren.
            ReDim m_ListItems(Items.Count - 1)
            m_ListParent = MenusOfForm.Add("List")
            For i = 0 To Items.Count - 1
                m_ListItems(i) = New MenuItem(MenusOfForm, Items(i).m_CurrentCaption, 0)
                MenusOfForm.Add("List", m_ListItems(i))
                ' Check marks copy Selected once, at construction. Later list changes show only in
                ' a newly built body.
                m_ListItems(i).Checked = Items(i).Selected
                m_ListItems(i).m_CurrentCaption = Items(i).m_CurrentCaption
            Next

        End Sub

        Friend ReadOnly Property HasChildren() As Boolean
            Get
                Return Item.HasChildren() OrElse m_ListItems.Length > 0
            End Get
        End Property
        Friend Function GetChildBar() As MenuBar
            Dim MenuBar As MenuBar
            ' The submenu source is chosen in order: a stored layout under FullKey, then the list
            ' entries, then the item's own children. Every branch cleans up separators before
            ' returning.
            If Item.Menus.m_Layouts.ContainsKey(Item.FullKey) Then
                MenuBar = CType(Item.Menus.m_Layouts.Item(Item.FullKey), MenuBar)
                MenuBar.CleanUpSeparators()
                Return MenuBar
            ElseIf m_ListItems.Length > 0 Then
                MenuBar = New MenuBar(m_ListItems)
                MenuBar.CleanUpSeparators()
                Return MenuBar
            Else
                MenuBar = New MenuBar(Item.GetChildren, Item.Key)
                MenuBar.CleanUpSeparators()
                Return MenuBar
            End If
        End Function
        Protected Overrides Sub OnSetSize(ByVal Draw As BW2Browser.Forms.Drawing, ByVal MaxSize As System.Drawing.Size)
            Dim w As Integer

            w = CInt(Me.Skin.ControlSkin.MeasureString(Draw.GetGraphics, Item.m_CurrentCaption).Width)
            ' A caption measuring 120 with m_Size 80 is capped to 80, giving width 98. An m_Size
            ' of 0 means no cap.
            If Item.m_Size > 0 AndAlso w > Item.m_Size Then
                w = Item.m_Size
            End If
            Size = New Size(w + 18, Me.Skin.ControlSkin.MenuItemHeight)
        End Sub

        Protected Overrides Sub OnRefresh(ByVal Draw As BW2Browser.Forms.Drawing, ByVal Hover As Boolean, ByVal Pressing As Boolean, ByVal Pressed As Boolean)
            Dim State As BW2Browser.Skin.ControlState
            Dim Rect As Rectangle
            ' The checked background is painted first, so the text and image draw over it.
            If Item.Checked Then
                Rect = Me.Skin.ControlSkin.GetMenuElementRectangle(New System.Drawing.Rectangle(New Point(0, 0), Size))
                Me.Skin.ControlSkin.DrawMenuElement(Draw, Rect, BW2Browser.Skin.ControlState.Checked)
                Me.Skin.ControlSkin.DrawMenuItemBorder(Draw, Rect, Item.SubStyle, "", BW2Browser.Skin.ControlState.Checked)
            End If
            ' State starts at its default value, and each active condition is OR-ed in as a flag.
            If Pressing Then
                State = State Or BW2Browser.Skin.ControlState.Pressing
            End If
            If Not Item.Enabled Then
                State = State Or BW2Browser.Skin.ControlState.Disabled
            End If
            If Hover Then
                State = State Or BW2Browser.Skin.ControlState.Hover
            End If
            Dim offset As Integer = 18
            ' Without a picture the text rectangle starts at x 18, leaving the icon column empty.
            ' With a picture it starts at 0 and is 18 wider.
            If (PictureKey Is Nothing) Then offset = 0
            Me.Skin.ControlSkin.DrawTextAndImage(Draw, New Rectangle(18 - offset, 0, Size.Width + offset, Size.Height), State, Item.m_CurrentCaption, PictureKey, New BW2Browser.Skin.TextRenderInfo(BW2Browser.Skin.TextAlignment.Left, BW2Browser.Skin.TextAlignment.Center, StringTrimming.EllipsisCharacter), Nothing)
        End Sub

        Protected Overrides Sub OnMouseDown(ByVal x As Integer, ByVal y As Integer, ByVal Button As System.Windows.Forms.MouseButtons)
            ' Other buttons are ignored, which matches AllowButtonPressed.
            If Button = Windows.Forms.MouseButtons.Left OrElse Button = Windows.Forms.MouseButtons.Right Then
                Click(Button)
            End If

        End Sub
        Public Overrides Function AllowButtonPressed(ByVal button As MouseButtons) As Boolean
            Return button = MouseButtons.Left OrElse button = MouseButtons.Right
        End Function


        Private Sub m_ListParent_OnClick(ByVal sender As MenuItem, ByVal Button As System.Windows.Forms.MouseButtons) Handles m_ListParent.OnClick
            Dim Items As ListItems
            Dim i As Integer
            If TypeOf Item Is ListMenuItem Then
                Items = DirectCast(DirectCast(Item, ListMenuItem).List, ListItems)
                For i = 0 To Items.Count - 1
                    ' Every entry whose caption equals the sender's key is selected. No entry is
                    ' deselected here.
                    If Items(i).m_CurrentCaption = sender.Key Then
                        Items(i).Selected = True
                    End If
                Next

                ' The click is raised with no mouse button.
                Click(Windows.Forms.MouseButtons.None)
            End If

        End Sub
    End Class

End Namespace
