' A borderless popup window that shows one level of a menu, builds and measures a MenuBody for
' each entry of a MenuBar, and sizes itself to fit them. When the pointer rests on an entry, a
' short timer opens either a child MenuForm, several side-by-side child MenuForms when the submenu
' has too many entries to fit vertically, or a color DropDown. Refresh renders through m_Draw, and
' MyBase_Paint copies that result onto the window with Blit, so every visual change calls both in
' that order. Clicks, deactivation and closing tear down child forms and dropdowns recursively,
' and the shared MyMenu is hidden to dismiss the whole menu.
Imports System.ComponentModel

Namespace Tools
Class MenuForm
    Inherits Forms.WindowsForm
    Private m_Bar As MenuBar
    ''' <summary>
    ''' Kept parallel to the bar's items; a Nothing entry is a separator, and every loop over this
    ''' array skips or handles it that way.
    ''' </summary>
    Private m_Items() As MenuBody
    Private m_Tooltip As ToolTip
    ''' <summary>
    ''' Index into m_Items of the highlighted row, or -1 when no row is hovered.
    ''' </summary>
    Private m_MouseOverIndex As Integer = -1

    ''' <summary>
    ''' One-shot hover delay: it is recreated or restarted on each hover change and disposed in its
    ''' own Tick, so a submenu opens only after the pointer stays m_InitialWait ms on one item.
    ''' </summary>
    Private WithEvents m_TimerWait As Timer
    Private m_InitialWait As Integer = 250

    ''' <summary>
    ''' Item whose color dropdown is open; while set, MouseLeave keeps the current highlight.
    ''' </summary>
    Private m_DropdownMItem As MenuItem
    Private WithEvents m_Dropdown As DropDown
    ''' <summary>
    ''' Nothing when no submenu is open; it holds one form normally, or one per column when a long
    ''' submenu is split.
    ''' </summary>
    Private m_ChildForms() As MenuForm

    Private m_Draw As Forms.Drawing
    ''' <summary>
    ''' Shared by every MenuForm instance; HideMenu calls its Hide to close the entire menu tree.
    ''' </summary>
    Friend Shared MyMenu As BW2Menu

    Private m_FadeInterval As Integer = 25
    Private m_FadeInAddAmount As Single = 0.25
    Private m_FadeOutAddAmount As Single = -0.35
    Private m_FadeAdder As Single

    ''' <summary>
    ''' Fixed row height passed to each MenuBody and used for all per-row height estimates.
    ''' </summary>
    Private m_MaxHeight As Integer = 20
    Private m_SeparatorSize As Integer = 2
    Private m_DistanceBetween As Integer = 3
    Private m_LeftBorder As Integer = 2
    Private m_UpperBorder As Integer = 2
    Private m_LowerBorder As Integer = 2
    Private m_RightBorder As Integer = 2
    Private m_DistChildCol As Integer = 10
    Private m_ChildColWidth As Integer = 5
    Private m_PicColWidth As Integer = 22
    Private m_MinFormWidth As Integer = 30
    Private m_App As Application

    ''' <summary>
    ''' Computes the window size from the measured bodies. Height starts at the upper border plus
    ''' two gaps; each item adds its height plus a gap, each separator adds m_SeparatorSize plus a
    ''' gap, and the final size drops the last gap and adds the lower border. For item, separator,
    ''' item with 20 px rows: 8 + 23 + 5 + 23 = 59, giving a client height of 59 - 3 + 2 = 58.
    ''' </summary>
    Private Sub Init(Bar As MenuBar, Position As Point, Application As Application)
        m_App = Application
        m_Bar = Bar
        m_Tooltip = New ToolTip
        m_Tooltip.AutomaticDelay = 300
        ' A count of zero gives an empty array, so the loops below do nothing and only borders and
        ' gaps make up the size.
        ReDim m_Items(m_Bar.m_ItemCount - 1)
        For i As Integer = 0 To m_Items.GetUpperBound(0)
            If m_Bar.m_Items(i) Is Nothing Then
                m_Items(i) = Nothing
            Else
                m_Items(i) = New MenuBody(m_Bar.m_Items(i), MyMenu, Me)
            End If
        Next
        ShowInTaskbar = False
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.Manual
        ' Created before measuring because SetSize measures text through m_Draw.
        m_Draw = New Forms.Drawing(m_App.CurrentStyle.Colors.GetColor("MenuBackGround"))
        m_Draw.Font = Skin.ControlSkin.Font
        Dim Width As Integer = m_MinFormWidth
        Dim Height As Integer = m_UpperBorder + m_DistanceBetween * 2
        ' A temporary Graphics is opened only for the measuring session and released in the
        ' Finally.
        Dim Gfx As Graphics = CreateGraphics()
        Try
            m_Draw.StartSession(Gfx, Nothing, ClientSize)

            Dim HoldButPics As Boolean = False
            For i As Integer = 0 To m_Items.GetUpperBound(0)
                Dim Body As MenuBody = m_Items(i)
                If Body Is Nothing Then
                    Height += m_SeparatorSize + m_DistanceBetween
                    Continue For
                End If

                ' Width 0 lets the body pick its own width, while the height is fixed at one row.
                Body.SetSize(m_Draw, New Size(0, m_MaxHeight))
                If Body.m_Size.Width > Width Then
                    Width = Body.m_Size.Width
                End If
                ' Once any entry has children, the window keeps room for the arrow column.
                If HoldButPics = False Then
                    HoldButPics = Body.HasChildren
                End If

                Height += Body.m_Size.Height + m_DistanceBetween
            Next
            ' The widest body, at least m_MinFormWidth, plus the gap before the arrow column.
            Width += m_DistChildCol
            If HoldButPics Then
                Width += m_ChildColWidth
            End If
        Finally
            m_Draw.EndSession()
            Gfx.Dispose()
        End Try
        Size = New Size(Width + m_LeftBorder + m_RightBorder, Height - m_DistanceBetween + m_LowerBorder)
    End Sub

    ''' <summary>
    ''' Draws the content once before the window is shown, then raises it above other windows.
    ''' </summary>
    Private Sub AfterInit()
        Refresh()
        Dim Gfx As Graphics = CreateGraphics()
        Try
            MyBase_Paint(Me, New PaintEventArgs(Gfx, ClientRectangle))
        Finally
            Gfx.Dispose()
        End Try
        TopMost = True
    End Sub

    ''' <summary>
    ''' Root popup: moves the point up by both borders, then flips the window to the left of or
    ''' above the point when it would pass the right or bottom edge of the screen containing the
    ''' point, clamping at 0. For example, X 1800 and width 200 on a 1920 px screen gives 2000 &gt;
    ''' 1920, so X becomes 1600.
    ''' </summary>
    Friend Sub New(Bar As MenuBar, Position As Point, App As Application)
        Init(Bar, Position, App)
        Position = New Point(Position.X, Position.Y - m_UpperBorder - m_LowerBorder)
        Dim WorkingArea As Rectangle = Screen.GetBounds(Position)
        If Position.X + Size.Width > WorkingArea.Right Then
            Position.X -= Size.Width
            If Position.X < 0 Then
                Position.X = 0
            End If
        End If
        If Position.Y + Size.Height > WorkingArea.Bottom Then
            Position.Y -= Size.Height
            If Position.Y < 0 Then
                Position.Y = 0
            End If
        End If
        Location = Position

        AfterInit()
    End Sub

    ''' <summary>
    ''' Child popup. On horizontal overflow, it ends at the parent's left edge. On vertical
    ''' overflow, it moves up by its height minus one padded row (20 + 2 + 2 + 6 = 30), so a 150 px
    ''' window rises 120 px. The multi-column path passes AdjustPosition False because it computes
    ''' positions itself.
    ''' </summary>
    Private Sub New(Items() As MenuItem, Position As Point, App As Application, ParentFormPosition As Point, Optional AdjustPosition As Boolean = True)
        Dim Bar As New MenuBar(Items)
        Init(Bar, Position, App)
        Position = New Point(Position.X, Position.Y - m_UpperBorder - m_LowerBorder)
        If AdjustPosition Then
            Dim WorkingArea As Rectangle = Screen.GetBounds(Position)
            If Position.X + Size.Width > WorkingArea.Right Then
                Position.X = ParentFormPosition.X - Size.Width
            End If
            If Position.Y + Size.Height > WorkingArea.Bottom Then
                Position.Y -= (Size.Height - (m_MaxHeight + m_UpperBorder + m_LowerBorder + m_DistanceBetween * 2))
            End If
        End If
        Location = Position
        AfterInit()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Lets each cleanup step run even if an earlier one throws. Setting m_Draw to Nothing also
        ' makes later Refresh and Paint calls do nothing.
        On Error Resume Next
        MyBase.Dispose(disposing)
        If m_Tooltip IsNot Nothing Then
            m_Tooltip.Dispose()
            m_Tooltip = Nothing
        End If
        If m_Draw IsNot Nothing Then
            m_Draw.Dispose()
            m_Draw = Nothing
        End If
        If m_TimerWait IsNot Nothing Then
            m_TimerWait.Dispose()
            m_TimerWait = Nothing
        End If
    End Sub

    Friend ReadOnly Property Bar As MenuBar
        Get
            Return m_Bar
        End Get
    End Property

    ''' <summary>
    ''' Renders into m_Draw only; nothing appears on screen until MyBase_Paint blits the result.
    ''' </summary>
    Public Overrides Sub Refresh()
        If m_Draw Is Nothing Then
            Return
        End If
        Dim Gfx As Graphics = CreateGraphics()
        Try
            m_Draw.StartSession(Gfx, Nothing, ClientSize)
            Dim State As OblaTec.BW2Browser.Skin.ControlState
            Skin.ControlSkin.DrawMenuBackground(m_Draw, New Rectangle(New Point(), Size), State)
            Skin.ControlSkin.DrawMenuBorder(m_Draw, New Rectangle(New Point(), ClientSize), State)

            ' Running y-coordinate that repeats Init's layout, so every row lands where its size
            ' was measured.
            Dim H As Integer = m_UpperBorder + m_DistanceBetween
            For i As Integer = 0 To m_Items.GetUpperBound(0)
                Dim Body As MenuBody = m_Items(i)
                If Body IsNot Nothing Then
                    ' Centers an 18 px wide area in the 22 px picture column: 2 + CInt(11 - 9) =
                    ' 4.
                    Dim Position As New Point(m_LeftBorder + CInt(m_PicColWidth / 2 - 18 / 2), H)
                    ' The highlight box starts m_DistanceBetween above the row and spans the width
                    ' between the borders.
                    Dim Rectangle As New Rectangle(m_LeftBorder, Position.Y - m_DistanceBetween, ClientSize.Width - m_LeftBorder - m_RightBorder - 1, Body.m_Size.Height + m_DistanceBetween * 2 - 2)
                    If m_MouseOverIndex = i Then
                        Skin.ControlSkin.DrawMenuBackground(m_Draw, Rectangle, OblaTec.BW2Browser.Skin.ControlState.Hover)
                        Skin.ControlSkin.DrawMenuBorder(m_Draw, New Rectangle(Rectangle.Left, Rectangle.Top, Rectangle.Width, Rectangle.Height - 1), OblaTec.BW2Browser.Skin.ControlState.Hover)
                        ' Tooltip state is re-evaluated only for the hovered row, on each repaint.
                        ActivateTooltip(m_Draw, i)
                    End If
                    Body.Refresh(m_Draw, Position, m_MouseOverIndex = i, False, False)

                    ' An arrow marks rows that open something on hover, whether a submenu or a
                    ' color picker.
                    If Body.HasChildren OrElse TypeOf Body.Item Is ColorPickerMenuItem Then
                        m_Draw.Brush = Brushes.Black
                        ' With m_ChildColWidth 5, the triangle is 4 wide and 8 tall. For a 20 px
                        ' row, its top is H + CInt(10 - 4) = H + 6, so it spans H+6 to H+14 around
                        ' the row middle.
                        m_Draw.DrawFullTriangle(New Rectangle(ClientSize.Width - m_LeftBorder - m_ChildColWidth, H + CInt(m_Items(i).m_Size.Height / 2 - (m_ChildColWidth - 1)), m_ChildColWidth - 1, (m_ChildColWidth - 1) * 2), Forms.DrawDirection.Right)
                    End If

                    ' Both branches advance H exactly as Init advanced Height.
                    H += Body.m_Size.Height + m_DistanceBetween
                    Continue For
                End If

                Skin.ControlSkin.DrawMenuSeparator(m_Draw, 27, H, ClientSize.Width - 31)
                H += m_SeparatorSize + m_DistanceBetween
            Next
        Finally
            m_Draw.EndSession()
            Gfx.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Focus moving to another MenuForm, such as a parent or child, keeps the menu open; focus
    ''' going anywhere else dismisses the menu and any dropdown.
    ''' </summary>
    Public Sub MyBase_Deactivate(sender As Object, e As EventArgs) Handles MyBase.Deactivate
        Try
            If TypeOf Form.ActiveForm Is MenuForm Then
                Return
            End If
            HideMenu()
            HideDropDown()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Closing cascades down to every child form and dropdown below this one.
    ''' </summary>
    Public Sub MyBase_Closing(sender As Object, e As CancelEventArgs) Handles MyBase.Closing
        Try
            HideChildren()
            HideDropDown()
        Catch
        End Try
    End Sub

    Public Sub MyBase_Paint(sender As Object, e As PaintEventArgs) Handles MyBase.Paint
        Try
            If m_Draw Is Nothing Then
                Return
            End If
            m_Draw.Blit(e.Graphics, Nothing)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Only leaf items react to a press, because items with children open through the hover timer.
    ''' The index is saved before the menu is hidden and the hover cleared, so the item's handler
    ''' still runs on the right body after the menu is gone.
    ''' </summary>
    Public Sub MyBase_MouseDown(sender As Object, e As MouseEventArgs) Handles MyBase.MouseDown
        Try
            If m_MouseOverIndex > -1 AndAlso m_Items(m_MouseOverIndex).HasChildren = False Then
                Dim Index As Integer = m_MouseOverIndex
                HideMenu()
                m_MouseOverIndex = -1
                m_Items(Index).MouseDown(e.X, e.Y, e.Button)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The hit test uses only Y: a row's band runs from m_DistanceBetween above its top to its
    ''' bottom. Disabled items never match, so they are never highlighted and never open children.
    ''' </summary>
    Public Sub MyBase_MouseMove(sender As Object, e As MouseEventArgs) Handles MyBase.MouseMove
        Try
            Dim Index As Integer = -1
            For i As Integer = 0 To m_Items.GetUpperBound(0)
                Dim Item As MenuBody = m_Items(i)
                If Item IsNot Nothing Then
                    If e.Y >= Item.m_Position.Y - m_DistanceBetween AndAlso e.Y <= Item.m_Position.Y + Item.m_Size.Height Then
                        If Item.Item.Enabled Then
                            Index = i
                            Exit For
                        End If
                    End If
                End If
            Next
            ' An unchanged hover skips both the repaint and the timer restart, so small movements
            ' within a row don't delay the submenu.
            If Index = m_MouseOverIndex Then
                Return
            End If
            m_MouseOverIndex = Index
            ' Each new hover restarts the delay. Leaving all rows drops any pending timer, so no
            ' submenu opens.
            If Index >= 0 Then
                If m_TimerWait IsNot Nothing Then
                    m_TimerWait.Stop()
                Else
                    m_TimerWait = New Timer
                End If
                m_TimerWait.Interval = m_InitialWait
                m_TimerWait.Start()
            Else
                If m_TimerWait IsNot Nothing Then
                    m_TimerWait.Dispose()
                    m_TimerWait = Nothing
                End If
            End If
            ' Refresh followed by Paint makes the change visible immediately instead of waiting
            ' for a paint message.
            Refresh()
            Dim Gfx As Graphics = CreateGraphics
            Try
                MyBase_Paint(Me, New PaintEventArgs(Gfx, ClientRectangle))
            Finally
                Gfx.Dispose()
            End Try
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' While a submenu or dropdown is open, the highlight stays on the row that opened it.
    ''' </summary>
    Public Sub MyBase_MouseLeave(sender As Object, e As EventArgs) Handles MyBase.MouseLeave
        Try
            If m_ChildForms IsNot Nothing OrElse m_DropdownMItem IsNot Nothing Then
                Return
            End If
            m_MouseOverIndex = -1
            Refresh()
            Dim Gfx As Graphics = CreateGraphics()
            MyBase_Paint(Me, New PaintEventArgs(Gfx, ClientRectangle))
            Gfx.Dispose()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' A Nothing value dismisses the menu when a row is hovered or a dropdown item is set.
    ''' Otherwise the value is cast to Color, stored on the color picker item, and the item's Click
    ''' runs before the menu closes.
    ''' </summary>
    Private Sub m_Dropdown_Click(sender As DropDown, Value As Object) Handles m_Dropdown.Click
        Try
            If Value Is Nothing Then
                If m_MouseOverIndex > -1 OrElse m_DropdownMItem IsNot Nothing Then
                    m_MouseOverIndex = -1
                    HideMenu()
                End If
                Return
            End If

            m_MouseOverIndex = -1
            CType(m_DropdownMItem, ColorPickerMenuItem).SelectedColor = CType(Value, Color)
            m_DropdownMItem.Click()
            HideMenu()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Needs m_MouseOverIndex &gt;= 0. It takes the space above and below the hovered row minus 10
    ''' px, uses the larger side, and divides by the padded row height 23. For example, a row at 500
    ''' on a 1080 px screen gives 490 above and 570 below, so 570 \ 23 = 24 items.
    ''' </summary>
    Private Function GetMaxItemsCount() As Integer
        Dim MaxItemCount As Integer = 0
        Dim OverHookPos As Integer = Location.Y + m_Items(m_MouseOverIndex).m_Position.Y - 1
        Dim UpperHeight As Integer = OverHookPos - 10
        Dim LowerHeight As Integer = Screen.GetBounds(New Point(Location.X, OverHookPos)).Bottom - (OverHookPos + 10)
        If UpperHeight > LowerHeight Then
            MaxItemCount = UpperHeight \ (m_MaxHeight + m_DistanceBetween)
        Else
            MaxItemCount = LowerHeight \ (m_MaxHeight + m_DistanceBetween)
        End If
        Return MaxItemCount
    End Function

    ''' <summary>
    ''' Layout of one submenu column. X is its left edge when columns go right of this form,
    ''' ReverseX is its right edge when they go left, and Width and Height are its measured size.
    ''' </summary>
    Private Structure BarItems
        Friend Items() As MenuItem
        Friend X As Integer
        Friend ReverseX As Integer
        Friend Width As Integer
        Friend Height As Integer
    End Structure

    Public Sub ShowForm()
        Opacity = 1
        Show()
    End Sub

    ''' <summary>
    ''' Hides the form and disposes it, so it cannot be shown again; a new MenuForm is built each
    ''' time.
    ''' </summary>
    Public Sub HideForm()
        Opacity = 1
        Hide()
        MyBase.Dispose()
    End Sub

    ''' <summary>
    ''' Depth-first: each child closes its own children and dropdown before it hides itself.
    ''' </summary>
    Friend Sub HideChildren()
        If m_ChildForms IsNot Nothing Then
            For i As Integer = 0 To m_ChildForms.GetUpperBound(0)
                m_ChildForms(i).HideChildren()
                m_ChildForms(i).HideDropDown()
                m_ChildForms(i).HideForm()
            Next
        End If
        If m_Dropdown IsNot Nothing Then
            HideDropDown()
        End If
        m_ChildForms = Nothing
    End Sub

    ''' <summary>
    ''' A negative index closes everything. If the first open child already shows this item's bar,
    ''' as matched by key, nothing is rebuilt. Plain items close any open children, and other items
    ''' replace them.
    ''' </summary>
    Private Sub ShowChildren(Index As Integer)
        If Index < 0 Then
            HideChildren()
            Return
        End If
        Dim Body As MenuBody = m_Items(Index)
        If m_ChildForms IsNot Nothing Then
            If Body.Item.Key = m_ChildForms(0).Bar.m_Key Then
                Return
            End If
        End If
        Dim ColorPick As Boolean = TypeOf Body.Item Is ColorPickerMenuItem
        If Body.HasChildren = False AndAlso ColorPick = False Then
            HideChildren()
            Return
        End If
        If m_ChildForms IsNot Nothing Then
            HideChildren()
        End If
        If m_Dropdown IsNot Nothing Then
            HideDropDown()
        End If
        ' X of this form's right edge; in the multi-column path it then advances by each column's
        ' width.
        Dim ChildWidth As Integer = Location.X + Size.Width
        Dim OverHookPos As Integer = Location.Y + m_Items(m_MouseOverIndex).m_Position.Y - 1
        If ColorPick Then
            ShowColorDropDown(Body.Item, New Rectangle(ChildWidth, OverHookPos, Size.Width, Body.Size.Height))
            Return
        End If
        Dim Bar As MenuBar = m_Items(Index).GetChildBar
        Dim MaxItemCount As Integer = GetMaxItemsCount()

        ' When the submenu fits, a single child opens and positions itself against screen bounds.
        If Bar.Count <= MaxItemCount Then
            ReDim m_ChildForms(0)
            m_ChildForms(0) = New MenuForm(Bar.GetItems, New Point(ChildWidth, OverHookPos), m_App, Location)
            m_ChildForms(0).ShowForm()
            Return
        End If
        Dim Items() As MenuItem = Bar.GetItems
        Dim InternalReverseX As Integer = Location.X
        Dim AllParts As New ArrayList
        ' Column count is the ceiling of Count / MaxItemCount. For 50 items with a maximum of 24,
        ' that is 2 plus 1 for the remainder, giving columns of 24, 24 and 2.
        Dim Parts As Integer = Bar.Count \ MaxItemCount
        If (Bar.Count Mod MaxItemCount) > 0 Then
            Parts += 1
        End If
        ReDim m_ChildForms(Parts - 1)
        Dim X As Integer = 0
        Dim MaxHeight As Integer = 0
        For i As Integer = 0 To Parts - 1
            Dim ItemCount As Integer = MaxItemCount
            If MaxItemCount * (i + 1) > Bar.Count Then
                ItemCount = Bar.Count - (MaxItemCount * i)
            End If
            Dim IL(ItemCount - 1) As MenuItem
            Array.Copy(Items, MaxItemCount * i, IL, 0, ItemCount)
            ' Despite its name, ItemHeight holds the column width. It comes from caption widths
            ' plus 18, at least m_MinFormWidth, then the arrow gap, the arrow column if needed,
            ' and both borders. It mirrors Init without building MenuBody objects, and each row is
            ' counted at the fixed m_MaxHeight.
            Dim ItemHeight As Integer = m_MinFormWidth
            Dim Height As Integer = 0
            Dim Gfx As Graphics = Me.CreateGraphics
            Try
                Dim HoldColPics As Boolean = False
                For j As Integer = 0 To IL.GetUpperBound(0)
                    Dim BaseItem As MenuItem = IL(j)
                    If BaseItem Is Nothing Then
                        Height += m_SeparatorSize + m_DistanceBetween
                        Continue For
                    End If

                    ItemHeight = Math.Max(ItemHeight, CInt(Skin.ControlSkin.MeasureString(Gfx, BaseItem.CurrentCaption).Width) + 18)
                    If HoldColPics = False Then
                        HoldColPics = BaseItem.HasChildren
                    End If
                    Height += m_MaxHeight + m_DistanceBetween
                Next
                ItemHeight += m_DistChildCol
                If HoldColPics Then
                    ItemHeight += m_ChildColWidth
                End If
                ItemHeight += m_LeftBorder + m_RightBorder

            Finally
                Gfx.Dispose()
            End Try

            Dim CurrentForm As BarItems
            CurrentForm.Items = IL
            CurrentForm.X = ChildWidth
            CurrentForm.ReverseX = InternalReverseX
            CurrentForm.Width = ItemHeight
            CurrentForm.Height = Height
            AllParts.Add(CurrentForm)
            ' X totals the width of all columns, and MaxHeight tracks the tallest column.
            X += ItemHeight
            MaxHeight = Math.Max(MaxHeight, Height)
            ChildWidth += ItemHeight
            ' Walks left from this form's left edge, so column i's right edge sits next to column
            ' i-1 when mirrored.
            InternalReverseX -= ItemHeight
        Next
        Dim YTopPos As Integer = OverHookPos
        Dim XLeftPos As Integer = 0

        Dim WorkingArea As Rectangle = Screen.GetBounds(New Point(ChildWidth, OverHookPos))

        ' If the tallest column passes the bottom, it is lifted so its last row is near the
        ' hovered row. If that would pass the top, it is placed at (Bottom - (MaxHeight + 10)) \
        ' 2.
        If OverHookPos + MaxHeight + 10 > WorkingArea.Bottom Then
            If OverHookPos - MaxHeight - 10 < WorkingArea.Top Then
                YTopPos = (WorkingArea.Bottom - (MaxHeight + 10)) \ 2
            Else
                YTopPos -= (MaxHeight - (m_MaxHeight + m_DistanceBetween))
            End If
        End If
        ' False keeps columns to the right, True mirrors them to the left of this form, and
        ' UseDefault lays them out from XLeftPos when neither side fits.
        Dim Moved As TriState = TriState.False

        If Location.X + Size.Width + X + 10 > WorkingArea.Right Then
            If Location.X - X - 10 < WorkingArea.Left Then
                Moved = TriState.UseDefault
                ' Centers the column block on the screen's width: (Width - (X + 10)) \ 2.
                XLeftPos = (WorkingArea.Width - (X + 10)) \ 2
            Else
                Moved = TriState.True
            End If
        End If
        Dim PixelMoved As Integer = 0
        For i As Integer = 0 To AllParts.Count - 1
            Dim Item As MenuForm.BarItems = CType(AllParts(i), MenuForm.BarItems)
            Dim Position As New Point(Item.X, YTopPos)
            If Moved = TriState.True Then
                ' The first column ends at this form's left edge, and later columns continue
                ' further left.
                Position.X = Item.ReverseX - Item.Width
            ElseIf Moved = TriState.UseDefault Then
                Position.X = XLeftPos + PixelMoved
            End If
            PixelMoved += Item.Width
            ' AdjustPosition False keeps the constructor from moving the column computed here.
            m_ChildForms(i) = New MenuForm(Item.Items, Position, m_App, Location, False)
            m_ChildForms(i).ShowForm()
        Next
    End Sub

    ''' <summary>
    ''' Setting m_DropdownMItem keeps the hover highlight on MouseLeave and lets m_Dropdown_Click
    ''' find the item to update.
    ''' </summary>
    Private Sub ShowColorDropDown(BaseItem As MenuItem, Rect As Rectangle)
        m_DropdownMItem = BaseItem
        m_Dropdown = New DropDown
        m_Dropdown.ShowColorMenuItem(BaseItem.Menus.m_ControlDataProvider, Rect, Color.Empty)
    End Sub

    Public Sub HideDropDown()
        If m_DropdownMItem IsNot Nothing Then
            m_DropdownMItem = Nothing
        End If
        If m_Dropdown IsNot Nothing Then
            m_Dropdown.Hide()
            m_Dropdown = Nothing
        End If
    End Sub

    Private Sub HideMenu()
        If MyMenu IsNot Nothing Then
            MyMenu.Hide()
        End If
    End Sub

    ''' <summary>
    ''' A tooltip appears only while this form is active and the caption is wider than the item's
    ''' m_Size. It uses the item's own tooltip text when non-empty, otherwise the caption. An item
    ''' with m_Size 0 or an empty caption turns the tooltip off.
    ''' </summary>
    Private Sub ActivateTooltip(Draw As Forms.Drawing, ItemIndex As Integer)
        Try
            If m_Tooltip Is Nothing Then
                Return
            End If
            Dim Body As MenuBody = m_Items(ItemIndex)
            If Body Is Nothing OrElse Body.Item.m_Size = 0 Then
                DeactivateTooltip()
                Return
            End If
            Dim Text As String = Body.Item.CurrentCaption
            If Text = "" Then
                DeactivateTooltip()
                Return
            End If
            If Me Is Form.ActiveForm Then
                If Draw.GetTextWidth(Text) > Body.Item.m_Size Then
                    Dim T As String = Body.Item.m_CurrentToolTipText
                    If T = "" Then
                        T = Text
                    End If
                    m_Tooltip.SetToolTip(Me, T)
                    m_Tooltip.Active = True
                    Return
                End If
            End If
            DeactivateTooltip()
        Catch e As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Only an active tooltip is changed; setting AutomaticDelay to 0 also zeroes the ToolTip's
    ''' derived delays.
    ''' </summary>
    Private Sub DeactivateTooltip()
        If m_Tooltip IsNot Nothing AndAlso m_Tooltip.Active Then
            m_Tooltip.Active = False
            m_Tooltip.AutomaticDelay = 0
        End If
    End Sub

    ''' <summary>
    ''' Disposed first so it fires once per hover change. If the hover was cleared before it fired,
    ''' no children open.
    ''' </summary>
    Public Sub m_TimerWait_Tick(sender As Object, e As EventArgs) Handles m_TimerWait.Tick
        Try
            m_TimerWait.Dispose()
            m_TimerWait = Nothing
            If m_MouseOverIndex < 0 Then
                Return
            End If
            ShowChildren(m_MouseOverIndex)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Showing a popup does not take activation from the currently active window.
    ''' </summary>
    Protected Overrides ReadOnly Property ShowWithoutActivation() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Message &amp;H21 is answered with 3 and not passed to the base window procedure; every other
    ''' message goes through normally.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        Select Case m.Msg
            Case &H21
                m.Result = CType(3, IntPtr)
                Return
        End Select
        MyBase.WndProc(m)
    End Sub

End Class
End Namespace
