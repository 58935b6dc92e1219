' Lets the user save, delete and re-apply named filter selections per business object, and draws
' and drives a skinned scroll bar. The saved-filters menu item turns the filter toolbar's selected
' filters into a table and base64-encodes its bytes. It stores the result in
' tbw2UserToolbarFilters under user, business object and key, and on apply decodes it back into
' filters for the toolbar. The scroll bar keeps Min, Max, Value and DisplaySize, computes thumb
' size in Validate and thumb position in OnRefresh. Mouse down, move, up, wheel and a repeat timer
' turn into value changes that raise Change or Scroll.
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Global

Namespace Controls.Toolbars

    ''' <summary>
    ''' Menu item for saved filters; it overrides the hooks of ToolbarDynamicCollectionMenuItem to
    ''' persist, remove and apply entries, and the filter toolbar it works on must be set through
    ''' AddToFilterToolbar before saving or applying.
    ''' </summary>
    Public Class FilterToolbarSavedFiltersMenuItem
        Inherits ToolbarDynamicCollectionMenuItem

        'cachedCollection is an in-memory copy of the CollectionItems in the
        'database.
        Private Shared cachedCollectionValue As ToolbarDynamicCollection
        ''' <summary>
        ''' Set only by AddToFilterToolbar; SaveCollectionItem and ApplyCollectionItem dereference
        ''' it, so they fail, and only log, if it was never set.
        ''' </summary>
        Private filterToolbar As FilterToolbar
        Public Sub New()
            MyBase.New(
                "SavedFilters", ' menu item key
                "SavedFilters", ' resource for menu item caption
                "SaveFilterTo", ' resource for save new collection item command  
                "filter_save", ' picture for save collection item command
                "filter_delete", ' picture for delete collection item command 
                "SavedFilters") ' resource for tooltip
        End Sub

        ''' <summary>
        ''' Records the filter toolbar, registers this item with it through the base class, and only
        ''' then fetches the resulting menu item by key and places it on the given ToolBar.
        ''' </summary>
        Public Sub AddToFilterToolbar(filterToolbar As FilterToolbar, toolbar As ToolBar)
            Me.filterToolbar = filterToolbar
            MyBase.AddToToolbar(filterToolbar)
            toolbar.Add(filterToolbar.MenuItem(key))
        End Sub

        'Whenever the database is up, the collection from the database is cached.
        'Thereafter, only the cached collection is used for the list of items.
        Protected Overrides ReadOnly Property CachedCollection As ToolbarDynamicCollection
            Get
                ' The field is Shared, so the first access fills it for every instance with the
                ' rows of the user current at that time; this class never clears it, and an empty
                ' result still leaves a non-Nothing collection, so no reload happens.
                If cachedCollectionValue Is Nothing Then
                    cachedCollectionValue = New ToolbarDynamicCollection()
                    cachedCollectionValue.Load(LoadCollectionItems())
                End If
                Return cachedCollectionValue
            End Get
        End Property

        ''' <summary>
        ''' Builds one transactional script that updates the user's existing row for this business
        ''' object and key, or inserts one if none exists; the whole script runs at Execute, and any
        ''' exception is logged and swallowed, so the caller gets no sign of failure.
        ''' </summary>
        Protected Overrides Sub SaveCollectionItem(Key As String)
            Dim p As Portal = BusinessItem.Portal
            Using tx = p.CreateTransactionalDBScript
                Try
                    ' The stored value is the table's bytes in base64 so it fits a text column;
                    ' ApplyCollectionItem reverses this with FromBase64String and SetBytes, so
                    ' both sides must keep the same table format.
                    Dim filterTable As Tools.Table = filterToolbar.GetFiltersAsTable(filterToolbar.GetFilters(FilterToolbar.CollectionType.SelectedFilters))
                    'a saved filter is filterTable in byte array form converted to base64 string.
                    Dim value As String = Convert.ToBase64String(filterTable.GetBytes)
                    ' User ID, business object ID and key together identify a saved filter;
                    ' DeleteCollectionItem and ApplyCollectionItem match on the same three
                    ' columns.
                    Dim sql = "SELECT UserToolbarFilter_ID FROM tbw2UserToolbarFilters "
                    sql &= " WHERE UserToolbarFilter_User_ID=" & p.User.ID
                    sql &= " AND UserToolbarFilter_BusinessObject_ID=" & BusinessItem.BusinessObject.ID()
                    sql &= " AND UserToolbarFilter_Key=" & CDBStr(Key)
                    ' The lookup result is kept under the name HasStandard so that the If
                    ' condition and the UPDATE placeholder below can refer to it.
                    tx.AddSelect("HasStandard", sql)
                    tx.AddIf(DBCondition.NonEmpty, "HasStandard")

                    ' The placeholder takes UserToolbarFilter_ID from the HasStandard result set,
                    ' so the update targets the row found above instead of matching on the key
                    ' again.
                    tx.AddSQL("UPDATE tbw2UserToolbarFilters" &
                                    " SET UserToolbarFilter_Value=" & CDBStr(value) &
                                    " WHERE UserToolbarFilter_ID=[{ResultSet.HasStandard.UserToolbarFilter_ID}]")

                    tx.AddElse()

                    ' Insert branch, reached when HasStandard is empty; the column list and the
                    ' values below must stay in the same order: business object, user, key, value.
                    sql = "INSERT INTO tbw2UserToolbarFilters "
                    sql &= "(UserToolbarFilter_BusinessObject_ID, "
                    sql &= "UserToolbarFilter_User_ID, "
                    sql &= "UserToolbarFilter_Key, "
                    sql &= "UserToolbarFilter_Value) VALUES ("
                    sql &= BusinessItem.BusinessObject.ID()
                    sql &= ", " & p.User.ID
                    sql &= ", " & CDBStr(Key)
                    sql &= ", " & CDBStr(value)
                    sql &= ")"
                    tx.AddSQL(sql)

                    tx.AddEndIf()

                    ' Nothing reaches the database before this call; the Using block disposes the
                    ' script afterwards, whether Execute succeeded or threw.
                    tx.Execute()
                Catch ex As Exception
                    p.Trace.Log(ex, Me)
                End Try
            End Using
        End Sub

        ''' <summary>
        ''' Removes every row matching user, business object and key; a key with no row deletes
        ''' nothing and raises no error. The portal comes from Portal.CurrentInstance here, unlike
        ''' the other methods.
        ''' </summary>
        Protected Overrides Sub DeleteCollectionItem(Key As String)
            Dim p As Portal = Portal.CurrentInstance
            Using tx = p.CreateTransactionalDBScript
                Try
                    Dim sql = "DELETE FROM tbw2UserToolbarFilters "
                    sql &= " WHERE UserToolbarFilter_User_ID=" & p.User.ID
                    sql &= " AND UserToolbarFilter_BusinessObject_ID=" & BusinessItem.BusinessObject.ID()
                    sql &= " AND UserToolbarFilter_Key=" & CDBStr(Key)
                    tx.AddSQL(sql)
                    tx.Execute()
                Catch ex As Exception
                    p.Trace.Log(ex, Me)
                End Try
            End Using
        End Sub

        ''' <summary>
        ''' Reads the stored value for the key and hands the decoded filters to the filter toolbar;
        ''' a missing or empty value clears the selection instead. A value that is not valid base64
        ''' makes FromBase64String throw, which is logged, and the selection stays unchanged.
        ''' </summary>
        Protected Overrides Sub ApplyCollectionItem(Key As String)
            Dim p = Me.Portal
            Try
                Dim sql = String.Format(
                "SELECT UserToolbarFilter_Value 
FROM tbw2UserToolbarFilters
WHERE UserToolbarFilter_User_ID = {0}
AND UserToolbarFilter_BusinessObject_ID = {1}
AND UserToolbarFilter_Key = {2}", p.User.ID, BusinessItem.BusinessObject.ID(), CDBStr(Key))

                Dim value As String = p.GetSQLValue(sql)
                ' Covers both an empty string and Nothing, however GetSQLValue reports a key
                ' without a row.
                If String.IsNullOrEmpty(value) Then
                    filterToolbar.ClearSelection()
                    Return
                End If
                Dim filterTable As New Tools.Table
                filterTable.SetBytes(Convert.FromBase64String(value))
                filterToolbar.SetSelectedFilters(filterToolbar.GetFiltersFromTable(filterTable))

            Catch ex As Exception
                p.Trace.Log(ex, Me)
            End Try
        End Sub

        'These functions deal with the database dependant collection items.
        Private Function LoadCollectionItems() As IEnumerable(Of ToolbarDynamicCollectionItem)
            ' Reads every saved filter of the current user across all business objects, turning
            ' each row into an item built from the business object's GUID and the key.
            Dim sql = String.Format(
"SELECT UserToolbarFilter_ID, UserToolbarFilter_BusinessObject_ID, UserToolbarFilter_Key
FROM tbw2UserToolbarFilters
WHERE UserToolbarFilter_User_ID = {0}", Me.Portal.User.ID)

            Dim dbt = Me.Portal.GetTable(sql)
            Dim lCollectionItems As New List(Of ToolbarDynamicCollectionItem)
            For i As Integer = 0 To dbt.RowCount - 1
                Dim boId = dbt.GetValueAsInt64(i, "UserToolbarFilter_BusinessObject_ID")
                Dim key = dbt.GetValueAsString(i, "UserToolbarFilter_Key")
                ' Rows whose business object ID no longer exists in the configuration are logged
                ' and skipped, so they never appear in the list.
                If Portal.ConfigurationInfo.BusinessObjectInfos.Exists(boId) Then
                    lCollectionItems.Add(New ToolbarDynamicCollectionItem(Portal.GetItemGUIDbyID(boId), Nothing, key))
                Else
                    Portal.Trace.Log(String.Format("User toolbar filter {0} / {1} refers to a non existing business object id {2}", dbt.GetValueAsInt64(i, "UserToolbarFilter_ID"), key, boId), Me)
                End If
            Next
            Return lCollectionItems
        End Function
    End Class

End Namespace

Namespace Controls

    ''' <summary>
    ''' Skinned scroll bar control: arrow regions step by ValueStep, the track regions beside the
    ''' thumb step by PageStep, the thumb can be dragged, and holding an arrow or page region
    ''' repeats through a timer.
    ''' </summary>
    Public Class ScrollBar
        Inherits Forms.Control

        ''' <summary>
        ''' Delay in milliseconds before a held arrow or page region repeats; the first Tick
        ''' switches the timer to m_StepInterval, so holding gives one step at once, the next after
        ''' 300 ms, then one every 30 ms.
        ''' </summary>
        Protected m_InitialWait As Integer = 300
        Protected m_StepInterval As Integer = 30

        ''' <summary>
        ''' Takes its background color from the container right away, and again on each design style
        ''' change.
        ''' </summary>
        Sub New(Container As Forms.ControlContainer)

            MyBase.New(Container)

            SetColors()

        End Sub

        Protected Overrides Sub OnDispose()

            ' Errors while disposing the timer are ignored so that MyBase.OnDispose always runs.
            On Error Resume Next

            If m_Timer IsNot Nothing Then
                m_Timer.Dispose()
                m_Timer = Nothing
            End If

            MyBase.OnDispose()

        End Sub

        Public Overrides Sub OnDesignStyleChanged()

            SetColors()

            MyBase.OnDesignStyleChanged()

        End Sub

        Private Sub SetColors()

            SetBackColor(Container.Backcolor)

        End Sub

        Friend Sub SetBackColor(c As Color)

            SetDrawBackColor(c)

        End Sub

        ''' <summary>
        ''' Calls Validate first so the thumb size is current before the position is derived from
        ''' it. The track length for the thumb is the bar length minus the thumb and the two square
        ''' end buttons with a 1-pixel gap each. Example, vertical 16 wide, 200 high, thumb 40, Min
        ''' 0, Max 100, Value 50: track 200-40-34 = 126, position 126/100*50 = 63.
        ''' </summary>
        Protected Overrides Sub OnRefresh(Draw As Forms.Drawing)

            Validate()

            Dim bs As Skin.ControlState
            Dim ms As Skin.ControlState

            If Not Enabled Then
                bs = OblaTec.BW2Browser.Skin.ControlState.Disabled
                ms = OblaTec.BW2Browser.Skin.ControlState.Disabled
            Else
                ' Zero sets no state flags, so enabled parts start in the normal state and only
                ' get Hover or Pressed added below.
                bs = 0
                ms = 0
            End If

            Skin.ControlSkin.DrawScrollBarBackground(Draw, New Rectangle(New Point(), Size), bs)
            Skin.ControlSkin.DrawScrollBarBorder(Draw, New Rectangle(New Point(), Size), 0, m_Horizontal)

            If Not m_Horizontal Then

                'Calculate mover pos
                If m_Min = m_Max Then
                    ' With Min equal to Max, Validate has clamped Value to Min, so this yields 0
                    ' and avoids dividing by zero.
                    m_MoverPos = (Size.Height - m_MoverSize - 2 * (Size.Width + 1)) * (m_Value - m_Min)
                Else
                    m_MoverPos = (((Size.Height - m_MoverSize - 2 * (Size.Width + 1))) / (m_Max - m_Min) * (m_Value - m_Min))
                End If

            Else

                'Calculate mover pos
                If m_Min = m_Max Then
                    m_MoverPos = (Size.Width - m_MoverSize - 2 * (Size.Height + 1)) * (m_Value - m_Min)
                Else
                    m_MoverPos = ((Size.Width - m_MoverSize - 2 * (Size.Height + 1)) / (m_Max - m_Min) * (m_Value - m_Min))
                End If

            End If

            ' Hover or pressed states are drawn only while the pointer is over some region; while
            ' a button is held the rectangle is recomputed from the current thumb position, so the
            ' highlight follows the thumb during a drag.
            If Not m_OverRect.IsEmpty Then

                If m_Button > 0 Then
                    'Button move
                    m_OverRect = Skin.ControlSkin.GetScrollBarButtonRect(m_Button, Size, m_MoverPos, m_MoverSize, m_Horizontal)
                End If

                ' If the tracked rectangle lies on the thumb, the thumb is drawn pressed while
                ' code 3 (the drag state used in OnMouseMove) is held, otherwise hovered; any
                ' other region marks the buttons' state instead.
                If FindMover(m_OverRect) Then
                    If m_Button = 3 Then
                        ms = ms Or OblaTec.BW2Browser.Skin.ControlState.Pressed
                    Else
                        ms = ms Or OblaTec.BW2Browser.Skin.ControlState.Hover
                    End If
                Else
                    If m_Button > 0 AndAlso m_Button <> 3 Then
                        bs = bs Or OblaTec.BW2Browser.Skin.ControlState.Pressed
                    Else
                        bs = bs Or OblaTec.BW2Browser.Skin.ControlState.Hover
                    End If
                End If

            End If

            Skin.ControlSkin.DrawScrollBarSlider(Draw, New Rectangle(New Point(), Size), m_MoverPos, m_MoverSize, ms, m_Horizontal)
            Skin.ControlSkin.DrawScrollBarButtons(Draw, New Rectangle(New Point(), Size), m_OverRect, bs, m_Horizontal, m_Button)

        End Sub

        ''' <summary>
        ''' Tests containment of a whole rectangle, not a point: true when rect lies inside the
        ''' thumb's rectangle, as it does when m_OverRect was computed for the thumb.
        ''' </summary>
        Private Function FindMover(rect As Rectangle) As Boolean

            Dim boverButton As Boolean = False
            Dim moverRect = Skin.ControlSkin.GetScrollBarButtonRect(ScrollBarButton.Mover, Size, m_MoverPos, m_MoverSize, m_Horizontal)

            If moverRect.Contains(rect) Then
                boverButton = True
            End If

            Return boverButton

        End Function

        ''' <summary>
        ''' Forces the thickness through the ByRef Size, so only the length can be chosen by the
        ''' caller; horizontal and vertical bars take their thickness from different sources.
        ''' </summary>
        Protected Overrides Sub OnResize(ByRef Position As Point, ByRef Size As Size)

            If m_Horizontal Then
                Size.Height = Application.CurrentStyle.Metrics.ScrollBarSize
            Else
                Size.Width = Skin.ControlSkin.ScrollBarSize
            End If

        End Sub

        ''' <summary>
        ''' Ignores input while locked or disabled, outside the control's inner area (the outer edge
        ''' pixels count as outside) and for any mouse button but the left alone. The hit test runs
        ''' in the same order as FindButton: end buttons, thumb, track below, track above.
        ''' </summary>
        Protected Overrides Sub OnMouseDown(x As Integer, y As Integer, Buttons As Windows.Forms.MouseButtons)

            If m_ChangeLock Then Exit Sub
            If Not Enabled Then Exit Sub
            If x <= 0 Then Exit Sub
            If x >= Size.Width Then Exit Sub
            If y <= 0 Then Exit Sub
            If y >= Size.Height Then Exit Sub
            If Buttons <> Windows.Forms.MouseButtons.Left Then Exit Sub

            Dim oldVal = m_Value
            Dim oldBtn As Integer = m_Button

            Dim pc As Double

            If Not m_Horizontal Then

                'If over up button
                If y < Size.Width - 2 Then
                    'If over up button
                    m_Value -= m_Step
                    Validate()
                    m_Button = ScrollBarButton.Up
                ElseIf y > Size.Height - Size.Width + 1 Then
                    'If over down button
                    m_Value += m_Step
                    Validate()
                    m_Button = ScrollBarButton.Down
                ElseIf (y > m_MoverPos + Size.Width + 1 AndAlso y < m_MoverPos + Size.Width + m_MoverSize + 1) Then
                    'Over mover
                    m_Button = ScrollBarButton.Mover
                    ' Stores the grab point relative to the thumb so that dragging in OnMouseMove
                    ' keeps the thumb under the same spot of the pointer.
                    m_MoveOffset = y - m_MoverPos
                ElseIf y >= m_MoverPos + Size.Width + m_MoverSize + 1 Then
                    'Below mover
                    m_Button = ScrollBarButton.PageDown
                    m_Value += PageStep
                    Validate()
                ElseIf y < m_MoverPos + Size.Width + 1 Then
                    'Above mover
                    m_Button = ScrollBarButton.PageUp
                    m_Value -= PageStep
                    Validate()
                Else
                    'WTF?
                    pc = (y - m_MoverSize) / (Size.Height - m_MoverSize - 2 * (Size.Width + 1) - 1)
                    m_Value = pc * (m_Max - m_Min) + m_Min
                    Validate()
                    If m_Value <> oldVal Then RaiseEvent Change()
                    Refresh()
                End If

            Else

                'If over left button
                If x < Size.Height - 2 Then
                    'If over left button
                    m_Value -= m_Step
                    Validate()
                    m_Button = ScrollBarButton.Up
                ElseIf x > Size.Width - Size.Height + 1 Then
                    'If over right button
                    m_Value += m_Step
                    Validate()
                    m_Button = ScrollBarButton.Down
                ElseIf (x > m_MoverPos + Size.Height + 1 AndAlso x < m_MoverPos + Size.Height + m_MoverSize + 1) Then
                    'Over mover
                    m_Button = ScrollBarButton.Mover
                    m_MoveOffset = x - m_MoverPos
                ElseIf x >= m_MoverPos + Size.Height + m_MoverSize + 1 Then
                    'Below mover
                    m_Button = ScrollBarButton.PageDown
                    m_Value += PageStep
                    Validate()
                ElseIf x < m_MoverPos + Size.Height + 1 Then
                    'Above mover
                    m_Button = ScrollBarButton.PageUp
                    m_Value -= PageStep
                    Validate()
                Else
                    'WTF?
                    pc = (x - m_MoverSize) / (Size.Width - m_MoverSize - 2 * (Size.Height + 1) - 1)
                    m_Value = pc * (m_Max - m_Min) + m_Min
                    Validate()
                    If m_Value <> oldVal Then RaiseEvent Change()
                    Refresh()
                End If

            End If

            ' Remembers the pressed region so OnRefresh can draw it pressed.
            m_OverRect = Skin.ControlSkin.GetScrollBarButtonRect(m_Button, Size, m_MoverPos, m_MoverSize, m_Horizontal)

            ' Codes 1, 2, 4 and 5 (the arrow and page regions, as stepped by the timer) start the
            ' repeat timer and report the first step at once; a thumb press only repaints, and its
            ' Change is raised on mouse up.
            If m_Button = 1 OrElse m_Button = 2 OrElse m_Button = 4 OrElse m_Button = 5 Then
                m_Timer = New Windows.Forms.Timer
                m_Timer.Interval = m_InitialWait
                m_Timer.Enabled = True
                If m_Value <> oldVal Then RaiseEvent Change()
                Refresh()
            ElseIf m_Button = 3 Then
                Refresh()
            End If

        End Sub

        Protected Overrides Sub OnMouseMove(x As Integer, y As Integer)

            If m_ChangeLock Then Exit Sub
            If Not Enabled Then Exit Sub

            Dim repaint As Boolean
            Dim pc As Double

            If m_Button = 0 Then

                ' Hover tracking while no button is held; page regions 4 and 5 are treated as 0,
                ' so the track beside the thumb gets no hover highlight. A repaint happens only
                ' when the hovered rectangle changes.
                Dim btn As Integer = FindButton(x, y)
                If btn = 4 OrElse btn = 5 Then btn = 0
                Dim rect As Rectangle = Skin.ControlSkin.GetScrollBarButtonRect(btn, Size, m_MoverPos, m_MoverSize, m_Horizontal)

                If Not m_OverRect.Equals(rect) Then
                    m_OverRect = rect
                    repaint = True
                End If
            End If

            If m_Button = 3 Then

                Dim oldVal = m_Value

                If Not m_Horizontal Then

                    ' Maps the new thumb position onto the value range. Example: grab offset 20, y
                    ' 103, track 125: pc = 83/125 = 0.664, so Value = 66 for Min 0 and Max 100.
                    ' Clamping handles the pointer leaving the track, and NaN arises when the
                    ' track length is zero.
                    pc = (y - m_MoveOffset) / (Size.Height - m_MoverSize - 2 * (Size.Width + 1) - 1)
                    If pc > 1 Then pc = 1
                    If pc < 0 Then pc = 0
                    If Double.IsNaN(pc) Then pc = 0
                    m_Value = pc * (m_Max - m_Min) + m_Min
                    Validate()

                Else

                    pc = (x - m_MoveOffset) / (Size.Width - m_MoverSize - 2 * (Size.Height + 1) - 1)
                    If pc > 1 Then pc = 1
                    If pc < 0 Then pc = 0
                    If Double.IsNaN(pc) Then pc = 0
                    m_Value = pc * (m_Max - m_Min) + m_Min
                    Validate()

                End If

                ' During a drag only Scroll is raised; Change follows once on mouse up.
                If oldVal <> m_Value Then
                    RaiseEvent Scroll()
                    repaint = True
                End If
            End If

            If repaint Then Refresh()

        End Sub

        Protected Overrides Sub OnMouseUp(x As Integer, y As Integer)

            ' The timer is stopped before any other check, so repeating ends even when the control
            ' is disabled or locked.
            If m_Timer IsNot Nothing Then
                m_Timer.Dispose()
                m_Timer = Nothing
            End If

            If Not Enabled Then Exit Sub

            ' A repaint is needed if a highlight is still set although the pointer has left.
            Dim repaint As Boolean = (Not m_OverRect.IsEmpty AndAlso Not m_Over)

            If m_ChangeLock Then Exit Sub

            If m_Button <> 0 Then

                ' Called by the timer with -1, -1 as well; FindButton returns 0 for such points,
                ' which clears the hover rectangle.
                Dim btn As Integer = FindButton(x, y)
                If btn = 4 OrElse btn = 5 Then btn = 0
                m_OverRect = Skin.ControlSkin.GetScrollBarButtonRect(btn, Size, m_MoverPos, m_MoverSize, m_Horizontal)
                If m_Button = 3 Then RaiseEvent Change()
                m_Button = 0

                repaint = True

            End If

            If repaint Then Refresh()

        End Sub

        Protected Overrides Sub OnMouseWheel(Delta As Integer)

            If Not Enabled Then Exit Sub
            If m_ChangeLock OrElse IsHorizontal Then ParentMouseWheel(Delta) : Exit Sub

            Dim oldVal = m_Value
            ' A wheel notch is 120, so Delta 120 with factor 1 and step 1 lowers Value by 2, and
            ' Delta -240 raises it by 4.
            m_Value -= CInt(Delta * m_WheelFactor / 120 * m_Step * 2)
            Validate()
            If oldVal <> m_Value Then Refresh() : RaiseEvent Change()

        End Sub

        ''' <summary>
        ''' Same hit test as OnMouseDown, returning the region code, or 0 outside the control and on
        ''' the one pixel just above the thumb.
        ''' </summary>
        Private Function FindButton(x As Integer, y As Integer) As Integer

            If x < 0 OrElse x >= Size.Width OrElse y < 0 OrElse y >= Size.Height Then Return 0

            If Not m_Horizontal Then

                'If over up button
                If y < Size.Width - 2 Then
                    'If over up button
                    Return ScrollBarButton.Up
                End If

                'If over down button
                If y > Size.Height - Size.Width + 1 Then
                    'If over down button
                    Return ScrollBarButton.Down
                End If

                If y > m_MoverPos + Size.Width + 1 AndAlso y < m_MoverPos + Size.Width + m_MoverSize + 1 Then
                    'Over mover
                    Return ScrollBarButton.Mover
                End If

                'Below mover
                If y >= m_MoverPos + Size.Width + m_MoverSize + 1 Then
                    'Below mover
                    Return ScrollBarButton.PageDown
                End If

                'Above mover
                If y < m_MoverPos + Size.Width + 1 Then
                    Return ScrollBarButton.PageUp
                End If

            Else

                'If over up button
                If x < Size.Height - 2 Then
                    'If over up button
                    Return ScrollBarButton.Up
                End If

                'If over down button
                If x > Size.Width - Size.Height + 1 Then
                    'If over down button
                    Return ScrollBarButton.Down
                End If

                If x > m_MoverPos + Size.Height + 1 AndAlso x < m_MoverPos + Size.Height + m_MoverSize + 1 Then
                    'Over mover
                    Return ScrollBarButton.Mover
                End If

                'Below mover
                If x >= m_MoverPos + Size.Height + m_MoverSize + 1 Then
                    'Below mover
                    Return ScrollBarButton.PageDown
                End If

                'Above mover
                If x < m_MoverPos + Size.Height + 1 Then
                    Return ScrollBarButton.PageUp
                End If

            End If

            Return 0

        End Function

        Protected Overrides Sub OnMouseLeave()

            If Not Enabled Then Exit Sub

            m_Over = False
            ' While a button is held the rectangle is kept, so the pressed region still draws
            ' pressed after the pointer leaves.
            If m_Button = 0 Then m_OverRect = Rectangle.Empty
            Refresh()

        End Sub

        Protected Overrides Sub OnMouseEnter()

            If Not Enabled Then Exit Sub

            m_Over = True
            Refresh()

        End Sub

        ''' <summary>
        ''' Clamps Value to Min first and then Max, so Max wins if Min exceeds Max. Thumb size is
        ''' the visible share of the client length: DisplaySize 50, range 0 to 100, client 168 gives
        ''' 50/151*166, about 55 pixels. The upper limit is checked first, so on a bar whose client
        ''' length is below 22 the thumb can be smaller than 20. DisplaySize 0 with Max 0 fills the
        ''' track, and any other case, such as the default DisplaySize -1, uses 40.
        ''' </summary>
        Private Sub Validate()

            If m_Value < m_Min Then m_Value = m_Min
            If m_Value > m_Max Then m_Value = m_Max

            If m_DisplaySize > 0 AndAlso m_Max > m_Min Then
                m_MoverSize = m_DisplaySize / (m_DisplaySize + m_Max - m_Min + 1) * (ClientSize - 2)
                If m_MoverSize >= ClientSize - 2 Then
                    m_MoverSize = ClientSize - 2
                ElseIf m_MoverSize < 20 Then
                    m_MoverSize = 20
                End If
            ElseIf m_DisplaySize = 0 AndAlso m_Max = 0 Then
                m_MoverSize = ClientSize - 2
            Else
                m_MoverSize = 40
            End If

        End Sub

#Region "Events"

        ''' <summary>
        ''' Created on each press of an arrow or page region and disposed on mouse up or dispose;
        ''' Handles wires up its Tick.
        ''' </summary>
        Private WithEvents m_Timer As Windows.Forms.Timer

        ''' <summary>
        ''' Raised for committed changes: steps, page steps, wheel, the Value setter, clamping by
        ''' Min or Max, and the end of a drag.
        ''' </summary>
        Public Event Change()
        ''' <summary>
        ''' Raised only while the thumb is being dragged.
        ''' </summary>
        Public Event Scroll()

        ''' <summary>
        ''' Repeats the held step until the mouse button is released, the pointer has left or the
        ''' container is gone; it then ends the repeat through OnMouseUp(-1, -1). Exceptions are
        ''' swallowed.
        ''' </summary>
        Private Sub m_Timer_Tick(sender As Object, e As EventArgs) Handles m_Timer.Tick

            Try

                If m_ChangeLock Then Exit Sub

                Application.DoEvents(True)
                If Windows.Forms.Control.MouseButtons = 0 Then m_Over = False
                If m_Over = False OrElse Container Is Nothing OrElse Container.Box Is Nothing OrElse Container.Box.IsDisposed OrElse Windows.Forms.Control.MouseButtons = 0 Then OnMouseUp(-1, -1) : Exit Sub
                ' Only the first tick waits m_InitialWait; afterwards ticks come every
                ' m_StepInterval.
                If m_Timer.Interval = m_InitialWait Then m_Timer.Interval = m_StepInterval

                Dim oldVal = m_Value
                Select Case m_Button
                    Case 2
                        'Up, left
                        m_Value -= m_Step
                    Case 1
                        'Down, right
                        m_Value += m_Step
                    Case 5
                        'PageUp, PageLeft
                        m_Value -= PageStep
                    Case 4
                        'PageDown, PageRight
                        m_Value += PageStep
                End Select
                Validate()
                If m_Value <> oldVal Then RaiseEvent Change()
                Refresh()

            Catch ex As Exception

                'Already removed probably.

            End Try

        End Sub

#End Region

#Region "Properties & Methods"

        Private m_Min As Integer = 0

        Private m_Max As Integer = 100
        Private m_Value As Integer
        ''' <summary>
        ''' Visible amount in value units; the default -1 gives the fixed 40-pixel thumb in Validate
        ''' and a page step of 1.
        ''' </summary>
        Private m_DisplaySize As Integer = -1
        ''' <summary>
        ''' Zero means PageStep is derived from DisplaySize.
        ''' </summary>
        Private m_pageStep As Integer = 0
        Private m_Step As Integer = 1
        Private m_WheelFactor As Single = 1
        Private m_MoverSize As Integer = 40
        ''' <summary>
        ''' Thumb offset in pixels from the end of the first end button, computed in OnRefresh.
        ''' </summary>
        Private m_MoverPos As Integer
        Private m_MoveOffset As Integer
        Private m_Horizontal As Boolean = False
        ''' <summary>
        ''' Code of the region pressed by the current mouse-down, 0 when none is held.
        ''' </summary>
        Private m_Button As Integer
        ''' <summary>
        ''' Rectangle of the region under the pointer or being held; empty when the pointer is away
        ''' and nothing is held.
        ''' </summary>
        Private m_OverRect As Rectangle
        Private m_Over As Boolean
        Private m_ChangeLock As Boolean

        ''' <summary>
        ''' Changing this neither repaints nor resizes; OnResize and the hit tests read it the next
        ''' time they run.
        ''' </summary>
        Public Property IsHorizontal As Boolean
            Get
                Return m_Horizontal
            End Get
            Set(value As Boolean)
                m_Horizontal = value
            End Set
        End Property

        ''' <summary>
        ''' Pulls Value up to the new Min and raises Change only when it had to; it is not checked
        ''' against Max.
        ''' </summary>
        Public Property Min As Integer
            Get
                Return m_Min
            End Get
            Set(value As Integer)
                If m_Min = value Then Exit Property
                m_Min = value
                If m_Value < m_Min Then m_Value = m_Min : RaiseEvent Change()
                Refresh()
            End Set
        End Property

        ''' <summary>
        ''' Pulls Value down to the new Max and raises Change only when it had to; it is not checked
        ''' against Min.
        ''' </summary>
        Public Property Max As Integer
            Get
                Return m_Max
            End Get
            Set(value As Integer)
                If m_Max = value Then Exit Property
                m_Max = value
                If m_Value > m_Max Then m_Value = m_Max : RaiseEvent Change()
                Refresh()
            End Set
        End Property

        Public Property PageStep As Integer
            Get
                If m_pageStep = 0 Then
                    ' Derived as 90 percent of DisplaySize, at least 1: DisplaySize 50 gives 45,
                    ' and the default -1 gives 1.
                    Return Math.Max(CInt(m_DisplaySize * 0.9), 1)
                Else
                    Return m_pageStep
                End If
            End Get
            Set(value As Integer)
                ' Negative values become 0, which switches back to the derived page step.
                m_pageStep = Math.Max(value, 0)
            End Set
        End Property

        ''' <summary>
        ''' Used by the end buttons, the repeat timer and, doubled, by the wheel.
        ''' </summary>
        Public Property ValueStep As Integer
            Get
                Return m_Step
            End Get
            Set(value As Integer)
                m_Step = value
            End Set
        End Property

        Public Property WheelFactor As Single
            Get
                Return m_WheelFactor
            End Get
            Set(value As Single)
                m_WheelFactor = value
            End Set
        End Property

        Public Property Value As Integer
            Get
                Return m_Value
            End Get
            Set(value As Integer)
                ' The new value is stored unclamped; Validate, run from OnRefresh, clamps it to
                ' Min and Max.
                If m_Value = value Then Exit Property
                m_Value = value
                Refresh()
                RaiseEvent Change()
            End Set
        End Property

        Public Property DisplaySize As Integer
            Get
                Return m_DisplaySize
            End Get
            Set(value As Integer)
                If m_DisplaySize = value Then Exit Property
                m_DisplaySize = value
                Refresh()
            End Set
        End Property

        ''' <summary>
        ''' Length between the two square end buttons: a vertical bar 16 wide and 200 high gives
        ''' 168. Validate sizes the thumb from it.
        ''' </summary>
        Public ReadOnly Property ClientSize As Integer
            Get
                If m_Horizontal Then
                    Return Size.Width - 2 * Size.Height
                Else
                    Return Size.Height - 2 * Size.Width
                End If
            End Get
        End Property

        ''' <summary>
        ''' While true, mouse and timer input is ignored and the wheel goes to the parent;
        ''' properties such as Value can still be set.
        ''' </summary>
        Public Property ChangeLock As Boolean
            Get
                Return m_ChangeLock
            End Get
            Set(value As Boolean)
                m_ChangeLock = value
            End Set
        End Property

#End Region

    End Class

End Namespace
