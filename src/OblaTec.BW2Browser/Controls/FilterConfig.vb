' Lets the user choose which filters of a FilterToolbar are selected, showing the available
' filters split into groups with one TreeGrid per group placed side by side. Assigning the
' FilterToolbar property loads the available filters, takes a snapshot of the current selection
' and builds the groups, so it must happen before layout, when ConfigureLayout turns each group
' into a grid. Each grid asks for its rows through a RefreshingData event, and
' CreateFilterGroupTable builds them from that grid's group while collecting node IDs that
' AfterRefreshingData expands. Clicks toggle Filter_Selected in the grid tables, and double clicks
' on browse entries append concrete value rows. Applying reads every grid table back into filter
' copies and passes removals and selections to the toolbar inside one suspended-update block.
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global

Namespace Controls
Public Class FilterConfig
    Inherits BusinessItem

    'VK@ApplyFilter
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Registers the four menu items whose keys OnMenuItemClickInternal switches on, then reads the
    ''' browse grouping threshold.
    ''' </summary>
    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()
        'VK@LoadFilterConfiguration
        'VK@SaveFilterConfiguration
        Menus.Add("ApplyFilterAndClose", "ApplyFilterAndClose", "filter_apply", "ApplyFilterAndClose")
        Menus.Add("ApplyFilter", "ApplyFilter", "filter_apply", "ApplyFilter")
        Menus.Add("ResetFilterToStandard", "ResetFilterToStandard", "filter", "ResetFilterToStandard")
        Menus.Add("ResetFilterConfiguration", "ResetFilterConfiguration", "filter_delete", "ResetFilterConfiguration")
        ' Used by BrowseFilter: when positive, a browse result with at most this many IDs gets one
        ' row per ID, and larger results collapse into one multi-ID row; at zero only a single-ID
        ' result gets its own row.
        m_GroupFilterFromCount = CInt(Portal.RegistryEntry("ec64b082-3214-4b5f-a376-665f90b39a99")) 'VK@GroupFilterFromCount(fuer grosse datenzuege)
    End Sub

    ''' <summary>
    ''' Calls the base first and then empties and releases the group lists, the selection lists and
    ''' the expand list.
    ''' </summary>
    Protected Overrides Sub OnDispose()
        'VK@SaveAsNewFilter
        'VK@DeleteFilter
        On Error Resume Next

        MyBase.OnDispose()

        ' Empties each group list; the dictionary keeps its keys.
        For Each FilterGroup As List(Of SimpleSQLFilter) In m_FilterGroups.Values
            FilterGroup.Clear()
            FilterGroup = Nothing
        Next

        m_FiltersAvailable = Nothing
        m_FiltersCurrentlySelected = Nothing
        If m_FiltersSelected IsNot Nothing Then
            m_FiltersSelected.Clear()
            m_FiltersSelected = Nothing
        End If

        If m_ParentIDsToExpand IsNot Nothing Then
            m_ParentIDsToExpand.Clear()
            m_ParentIDsToExpand = Nothing
        End If

        m_FilterToolbar = Nothing
    End Sub

    ''' <summary>
    ''' ConfigureLayout needs the designed grid TGCommonUsed to exist in Host, so it runs after the
    ''' base layout.
    ''' </summary>
    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()
        ConfigureLayout()
    End Sub

    Protected Overrides Sub OnFillToolBar()
        MyBase.OnFillToolBar()

        Host.ToolBar.Add(Menus("ApplyFilterAndClose"), True, 0)
        Host.ToolBar.Add(Menus("ApplyFilter"), False, 0)
    End Sub

    'Double Click -> Filter Selektieren
    'Selection Changed -> Filter auch ohne close anwenden
    Protected Overrides Sub OnControlEvent(sender As Forms.Control, e As Forms.ControlEventArg)
        MyBase.OnControlEvent(sender, e)

        ' A grid asks for its data; unless a double click is in progress, the table is built from
        ' the group whose key equals the grid's name. While m_IgnoreRefreshData is set the event
        ' stays unhandled, so rows just appended by BrowseFilter are not replaced by a rebuild.
        If TypeOf e Is TreeGrid.RefreshingData Then

            If Not m_IgnoreRefreshData Then
                Dim arg As TreeGrid.RefreshingData = CType(e, TreeGrid.RefreshingData)
                arg.Handled = True
                arg.Table = CreateFilterGroupTable(CType(sender, TreeGrid))
            End If
        ElseIf TypeOf e Is TreeGrid.AfterRefreshingData Then
            Dim TG As TreeGrid = CType(sender, TreeGrid)
            Try
                TG.IgnoreRefresh = True
                ' m_ParentIDsToExpand is shared by all grids and only grows while the item lives,
                ' so each grid is asked to expand every ID collected so far; IgnoreRefresh is
                ' reset in Finally even if ExpandRow throws.
                For Each GroupID As Long In m_ParentIDsToExpand
                    TG.ExpandRow(GroupID, False)
                Next
            Finally
                TG.IgnoreRefresh = False
            End Try
        ElseIf e.Name = "SelectionChanged" Then
            If Not m_IgnoreRefreshData Then
                ' Only selection changes made by the user act; programmatic changes, and any
                ' raised while a double click is handled, leave the table unchanged.
                Dim CurrentUserClick As Boolean = CBool(e("ClickedByUser"))
                If CurrentUserClick Then
                    e.Handled = True
                    Dim TG As TreeGrid = CType(sender, TreeGrid)
                    Dim tb As Table = TG.InnerTable
                    Dim FilterType As FilterType = CType(CInt(tb.GetValue(tb.CurrentRowIndex, "Filter_Type")), FilterType)
                    ' InStr returns 0 when the caption has no "...", which AddFilter appends only
                    ' for IsToBrowse filters. A caption "Project" toggles the row; "Project..." of
                    ' a type other than Custom or System is passed on as a double click so a
                    ' single click opens the browse.
                    If InStr(CStr(tb.GetValue(tb.CurrentRowIndex, "Filter_Caption")), "...", CompareMethod.Text) <= 0 OrElse FilterType = FilterType.Custom OrElse FilterType = FilterType.System Then
                        Dim NewValue As Boolean = Not CBool(tb.GetValue(tb.CurrentRowIndex, "Filter_Selected"))
                        tb.SetValue(tb.CurrentRowIndex, "Filter_Selected", NewValue)
                        ' Redraws so the rule that colours rows with Filter_Selected not "0" shows
                        ' the new state.
                        TG.Refresh()
                    Else
                        TG.Container.RaiseControlEvent(TG, New TreeGrid.DoubleClickRow())
                    End If
                End If
            End If
        ElseIf TypeOf e Is TreeGrid.DoubleClickRow Then
            ' Held for the whole handler so refreshes triggered inside it neither rebuild the
            ' table nor toggle rows; Finally clears it on every exit.
            m_IgnoreRefreshData = True
            Try
                e.Handled = True
                Dim TG As TreeGrid = CType(sender, TreeGrid)
                Dim tb As Table = TG.InnerTable
                Dim FilterType As FilterType = CType(CInt(tb.GetValue(tb.CurrentRowIndex, "Filter_Type")), FilterType)
                If InStr(CStr(tb.GetValue(tb.CurrentRowIndex, "Filter_Caption")), "...", CompareMethod.Text) <= 0 OrElse FilterType = FilterType.Custom OrElse FilterType = FilterType.System Then
                    ' A plain filter row is marked selected, all grids are applied together and
                    ' the item closes.
                    tb.SetValue(tb.CurrentRowIndex, "Filter_Selected", True)
                    ApplyFilters()
                    Close()
                Else
                    ' A browse row: the filter is loaded by its toolbar ID, BrowseFilter appends
                    ' the chosen value rows to the grid's inner table, and RefreshDataLocal shows
                    ' them without a rebuild because m_IgnoreRefreshData is still set.
                    Dim FilterID As Long = CType(tb.GetValue(tb.CurrentRowIndex, "Filter_FilterID"), Long)
                    BrowseFilter(TG, m_FilterToolbar.GetFilterFromDB(FilterID))
                    TG.RefreshDataLocal()
                End If
            Finally
                m_IgnoreRefreshData = False
            End Try
        ElseIf TypeOf e Is TreeGrid.QueryTooltipText Then
            Dim te As TreeGrid.QueryTooltipText = CType(e, TreeGrid.QueryTooltipText)
            ' Filter_Tooltip is filled only for multi-ID browse rows in SetFilterSelectedValues;
            ' for an empty text the event stays unhandled.
            Dim TooltipText As String = CType(CType(sender, TreeGrid).InnerTable.GetValue(te.RowIndex, "Filter_Tooltip"), String)

            If TooltipText <> "" Then
                te.Handled = True
                te.Displaying = True
                te.Text = TooltipText
            End If
        End If
    End Sub

    ''' <summary>
    ''' ApplyFilter applies without closing, so the user can go on changing the selection in the
    ''' open grids.
    ''' </summary>
    Protected Friend Overrides Sub OnMenuItemClickInternal(sender As OblaTec.BW2Browser.Tools.MenuItem, Button As System.Windows.Forms.MouseButtons)
        MyBase.OnMenuItemClickInternal(sender, Button)
        Select Case sender.Key
            Case "ApplyFilterAndClose"
                ApplyFilters()
                Close()
            Case "ApplyFilter"
                ApplyFilters()
                'VK@LoadFilterConfiguration
                'VK@SaveFilterConfiguration
            Case "ResetFilterConfiguration"
                ' Restores the selection as it was when the toolbar was assigned.
                ClearFilters()
            Case "ResetFilterToStandard"
                ResetToStandardFilters()
        End Select
    End Sub

    ''' <summary>
    ''' TGCommonUsed is shown only when the first translation group produced filters; the other
    ''' groups get new grids copied from it. PosIndex is passed ByRef so each shown grid takes the
    ''' next horizontal slot, and a hidden common grid leaves slot 1 to the first other group.
    ''' </summary>
    Private Sub ConfigureLayout()
        Dim PosIndex As Integer = 1
        Dim BaseTG As TreeGrid = CType(Host("TGCommonUsed"), TreeGrid)
        Dim BaseTGFilters As List(Of SimpleSQLFilter) = Nothing
        ' The first group is only added when it has filters, so the key may be missing.
        If m_FilterGroups.ContainsKey(BaseTG.Name) Then BaseTGFilters = m_FilterGroups(BaseTG.Name)
        If BaseTGFilters IsNot Nothing AndAlso BaseTGFilters.Count > 0 Then
            'VK@LayoutForCommonTG
            ConfigureTG(BaseTG)
            BaseTG.LayoutHint = GetLayoutHint(PosIndex)
        Else
            BaseTG.Visible = False
        End If

        For Each FilterGroupID As String In m_FilterGroups.Keys
            If FilterGroupID <> BaseTG.Name Then ConfigureFilterGroupLayout(Host, FilterGroupID, m_FilterGroups(FilterGroupID), BaseTG, PosIndex)
        Next
    End Sub

    ''' <summary>
    ''' The new grid is named by the group key, which RefreshingData and
    ''' GetFilterGroupSelectedFilters use to find its filters and the grid. The 200-wide starting
    ''' size is overridden by the LayoutHint slot. ConfigureTG runs after CopyConfiguration, so its
    ''' rules are the last ones applied.
    ''' </summary>
    Public Sub ConfigureFilterGroupLayout(Host As FormHost, TGName As String, Filters As List(Of SimpleSQLFilter), BaseTG As TreeGrid, ByRef PosIndex As Integer)
        If Filters IsNot Nothing AndAlso Filters.Count > 0 AndAlso Host IsNot Nothing Then
            Dim cc As ControlContainer = Host.ControlContainers(0)
            If cc IsNot Nothing Then
                Dim FilterGroupTG As TreeGrid = CType(cc.App.Controls.CreateInstance("TreeGrid", cc), TreeGrid)
                FilterGroupTG.Name = TGName
                FilterGroupTG.Position = New Point(cc.LeftBorder, cc.UpperBorder)
                FilterGroupTG.Size = New Size(200, cc.Height)
                FilterGroupTG.Anchor = New Anchor(True, True, True, True)
                FilterGroupTG.TabIndex = PosIndex
                FilterGroupTG.OriginalSize = FilterGroupTG.Size
                FilterGroupTG.LayoutHint = GetLayoutHint(PosIndex)
                BaseTG.CopyConfiguration(FilterGroupTG)
                ConfigureTG(FilterGroupTG)
                cc.Add(FilterGroupTG)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Splits 100% evenly by the number of groups, which equals the number of shown grids. With 3
    ''' groups CInt(100/3) is 33, so PosIndex 1, 2, 3 give 0-33, 33-66 and 66-99; PosIndex is raised
    ''' for the caller's next grid.
    ''' </summary>
    Private Function GetLayoutHint(ByRef PosIndex As Integer) As String
        Dim PosPercent As Integer = CInt(100 / m_FilterGroups.Count)
        Dim Left As Integer = (PosIndex - 1) * PosPercent
        Dim Right As Integer = PosIndex * PosPercent
        PosIndex = PosIndex + 1
        Return Left & "%;X2;L;" & Right & "%"
    End Function

    ''' <summary>
    ''' Clears existing rules first so repeated configuration does not stack them. Selected rows get
    ''' the style's Focus colour, and top-level rows (parent ID 0) get the style's base colour at
    ''' alpha 254.
    ''' </summary>
    Private Sub ConfigureTG(TG As TreeGrid)
        TG.IgnoreFocusDisplay = True
        TG.Rules.Clear()
        TG.Rules.Add(TG.Columns.GetHiddenColumn("Filter_Selected"), TreeGridRules.RuleOperator.NotEqual, "0", Me.Application.CurrentStyle.Colors.GetColor("Focus"), Nothing, Nothing, "", TriState.UseDefault, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
        Dim BackGroundBaseColor As Color = System.Drawing.Color.FromArgb(254, Me.Application.CurrentStyle.Colors.BaseColor)
        TG.Rules.Add(TG.Columns.GetHiddenColumn("Filter_Parent_Filter_ID"), TreeGridRules.RuleOperator.Equal, "0", BackGroundBaseColor, BackGroundBaseColor, Nothing, "", TriState.UseDefault, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
    End Sub

    Private Function IsBaseTG(FilterGroupTypeID As Long) As Boolean
        ' Row 0 of the translations table, ordered by Translation_Code, is the group shown in
        ' TGCommonUsed.
        Return FilterGroupTypeID = CLng(m_FilterGroupsTable.GetValue(0, "Translation_ID"))
    End Function

    ''' <summary>
    ''' Order matters: FillFilterGroup needs m_FiltersAvailable, and CreateFilterGroupTable later
    ''' needs both selection lists. Groups without filters are left out, so each dictionary entry
    ''' gets one grid. Dictionary.Add throws on a repeated key, so the toolbar can be assigned only
    ''' once per instance.
    ''' </summary>
    Private Sub InitConfiguration()
        m_FiltersAvailable = m_FilterToolbar.GetFilters(FilterToolbar.CollectionType.Filters)
        InitSelectedFilters()
        Dim FilterGroupSortKeyTranslationGroup As Long = Portal.GetItemIDbyGUID("6e775245-2de2-4775-a6f1-3c216aacd80f") 'Translation_GroupFilter
        ' Ordering by Translation_Code fixes which group lands in row 0 and becomes TGCommonUsed.
        m_FilterGroupsTable = GetTable("SELECT * FROM tbw2Translations WHERE Translation_BOID=" & FilterGroupSortKeyTranslationGroup & " ORDER BY Translation_Code")
        For i As Integer = 0 To m_FilterGroupsTable.RowCount - 1
            Dim FilterGroupCode As Long = CLng(m_FilterGroupsTable.GetValue(i, "Translation_ID"))
            Dim FilterGroupFilters As List(Of SimpleSQLFilter) = FillFilterGroup(FilterGroupCode)
            If FilterGroupFilters IsNot Nothing AndAlso FilterGroupFilters.Count > 0 Then
                If i = 0 Then
                    'VK@CommonUsed
                    m_FilterGroups.Add("TGCommonUsed", FilterGroupFilters)
                Else
                    m_FilterGroups.Add("TG" & FilterGroupCode, FilterGroupFilters)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' m_FiltersCurrentlySelected is the toolbar's selected-filter list, while m_FiltersSelected
    ''' holds Clone() results of it as of this call. That snapshot is the baseline for
    ''' Filter_SelectedBeforeConfig, for m_IgnoreSelection refreshes and for ClearFilters.
    ''' </summary>
    Private Sub InitSelectedFilters()
        m_FiltersCurrentlySelected = m_FilterToolbar.GetFilters(FilterToolbar.CollectionType.SelectedFilters)
        m_FiltersSelected.Clear()
        For Each currentSelectedFilter As SimpleSQLFilter In m_FiltersCurrentlySelected
            m_FiltersSelected.Add(CType(currentSelectedFilter.Clone(), SimpleSQLFilter))
        Next
    End Sub

    ''' <summary>
    ''' Filter_FilterID always holds the toolbar filter ID, while Filter_ID is the tree node key:
    ''' the filter ID for filter and group rows and the row index for value rows.
    ''' Filter_Parent_Filter_ID links a node to its parent, and 0 marks a top-level row.
    ''' </summary>
    Private Function CreateFilterGroupTable(TG As TreeGrid) As Table
        Dim PortalFilters As List(Of SimpleSQLFilter)
        Dim PortalFiltersSelected As List(Of SimpleSQLFilter)
        Dim BrowseFilters As List(Of SimpleSQLFilter)
        Dim Table As New Table
        Table.Columns.Add("Filter_ID", DataTypeEnum.tLong)
        Table.Columns.Add("Filter_BOID", DataTypeEnum.tLong)
        Table.Columns.Add("Filter_Parent_Filter_ID", DataTypeEnum.tLong) 'ID des Parents im Tree
        Table.Columns.Add("Filter_SortKey", DataTypeEnum.tString)
        Table.Columns.Add("Filter_BrowsePictureKey", DataTypeEnum.tString)

        Table.Columns.Add("Filter_IsSelectable", DataTypeEnum.tBoolean)
        Table.Columns.Add("Filter_Selected", DataTypeEnum.tBoolean)
        Table.Columns.Add("Filter_SelectedBeforeConfig", DataTypeEnum.tBoolean)


        Table.Columns.Add("Filter_FilterID", DataTypeEnum.tLong)
        Table.Columns.Add("Filter_Type", DataTypeEnum.tInteger)
        Table.Columns.Add("Filter_ExtKey", DataTypeEnum.tString)
        Table.Columns.Add("Filter_PictureKey", DataTypeEnum.tString)
        Table.Columns.Add("Filter_Caption", DataTypeEnum.tString)
        Table.Columns.Add("Filter_Tooltip", DataTypeEnum.tString)


        ' TG.Name must be a key of m_FilterGroups; the indexer throws otherwise.
        PortalFilters = m_FilterGroups(TG.Name)

        If PortalFilters IsNot Nothing Then
            BrowseFilters = New List(Of SimpleSQLFilter)
            PortalFiltersSelected = New List(Of SimpleSQLFilter)
            For Each PortalFilter As SimpleSQLFilter In PortalFilters
                Try
                    ' An expanding browse filter lists its values as child rows; when it is also
                    ' inlined, the value rows stand in place of the filter's own row.
                    Dim IsBrowseFilter As Boolean = PortalFilter.IsBrowseFilterType AndAlso PortalFilter.BrowseExpand
                    Dim BrowseInlined As Boolean = IsBrowseFilter AndAlso PortalFilter.BrowseInlined

                    Dim PortalFilterSelected As SimpleSQLFilter = m_FilterToolbar.GetFilterByID(m_FiltersCurrentlySelected, PortalFilter.FilterID)
                    Dim TableFilterSelected As SimpleSQLFilter = m_FilterToolbar.GetFilterByID(m_FiltersSelected, PortalFilter.FilterID)

                    ' During ResetTableSelection the opening snapshot, not the toolbar's live
                    ' selection, decides which rows appear selected.
                    If m_IgnoreSelection Then
                        PortalFilterSelected = TableFilterSelected
                    End If

                    Dim CurrentlySelected As Boolean = PortalFilterSelected IsNot Nothing AndAlso PortalFilterSelected.Selected

                    ' Ancestor group rows are added first. AddGroupFilter returns -1 when the
                    ' outermost group row already existed, so the group is then not marked to
                    ' expand here.
                    If PortalFilter.GroupID <> 0 Then
                        Dim itemIndex As Integer = AddGroupFilter(Table, PortalFilter, PortalFiltersSelected)
                        If itemIndex >= 0 AndAlso CurrentlySelected Then
                            MarkToExpand(Table, PortalFilter.GroupID)
                        End If
                    End If

                    ' Browse filters and IsToBrowse filters never show their own row as selected;
                    ' their selection is shown on the value rows added below.
                    If Not PortalFilter.IsBrowseFilterType OrElse Not BrowseInlined Then
                        Dim row As Integer = AddFilter(Table, PortalFilter, IsBrowseFilter)
                        Table.SetValue(row, "Filter_SelectedBeforeConfig", TableFilterSelected IsNot Nothing AndAlso Not PortalFilter.IsToBrowse AndAlso Not IsBrowseFilter)
                        Table.SetValue(row, "Filter_Selected", CurrentlySelected AndAlso Not PortalFilter.IsToBrowse AndAlso Not IsBrowseFilter)
                        'filter used for browse is not shown
                    End If

                    ' One child row per browse ID. A clone carrying the ID as ExtKey is used to
                    ' look up both the live selection and the snapshot, and the filter node is
                    ' expanded when any of its values is selected.
                    If IsBrowseFilter Then
                        Dim currentBrowseExpand As Boolean = False
                        Dim currentFilters() As Long = m_FilterToolbar.GetBrowseIDs(PortalFilter)
                        For i As Integer = 0 To currentFilters.GetUpperBound(0)
                            Dim row As Integer = AddFilter(Table, PortalFilter, False)
                            Dim currentFilter As SimpleSQLFilter = CType(PortalFilter.Clone(), SimpleSQLFilter)
                            currentFilter.ExtKey = CStr(currentFilters(i))
                            Dim filterSelected As SimpleSQLFilter = m_FilterToolbar.GetSelectedFilter(currentFilter)
                            Dim ignoresFilterSelected As SimpleSQLFilter = m_FilterToolbar.GetFilter(m_FiltersSelected, currentFilter)
                            If m_IgnoreSelection Then
                                PortalFilterSelected = TableFilterSelected
                            End If
                            Dim currentlySelectedFilter As Boolean = filterSelected IsNot Nothing AndAlso filterSelected.Selected
                            Table.SetValue(row, "Filter_SelectedBeforeConfig", ignoresFilterSelected IsNot Nothing)
                            If Not currentBrowseExpand Then
                                currentBrowseExpand = currentlySelectedFilter
                            End If
                            SetFilterSelectedValues(Table, row, PortalFilter, currentlySelectedFilter, currentFilters(i))
                        Next
                        If currentBrowseExpand Then
                            MarkToExpand(Table, PortalFilter.FilterID)
                        End If
                    End If
                    ' IsToBrowse filters found in the selection, or in the snapshot during a
                    ' reset, are handled in a second pass so that their chosen values become child
                    ' rows.
                    If PortalFilter.IsToBrowse AndAlso PortalFilterSelected IsNot Nothing Then
                        BrowseFilters.Add(PortalFilter)
                    End If
                Catch ex As Exception
                    ' A failing filter is reported and skipped; the remaining filters still
                    ' produce rows.
                    Me.GetInteractive(Of IInteractive).OnException(New BW2Exception(ex.Message), Nothing)
                End Try
            Next
            If BrowseFilters IsNot Nothing Then
                For Each browseFilter As SimpleSQLFilter In BrowseFilters
                    ' The same browse filter can be selected several times with different ExtKeys,
                    ' and each matching entry gets its own row.
                    For Each PortalFilterSelected As SimpleSQLFilter In m_FiltersCurrentlySelected
                        If PortalFilterSelected.FilterID = browseFilter.FilterID Then
                            Try
                                Dim PortalFilter As SimpleSQLFilter = PortalFilterSelected
                                Dim TableFilter As SimpleSQLFilter = m_FilterToolbar.GetFilter(m_FiltersSelected, PortalFilterSelected)
                                If m_IgnoreSelection Then
                                    PortalFilter = TableFilter
                                End If

                                If PortalFilter IsNot Nothing Then
                                    Dim FilterSelected As Boolean = (PortalFilter IsNot Nothing AndAlso PortalFilter.Selected)
                                    Dim row As Integer = AddFilter(Table, PortalFilter, False)
                                    Table.SetValue(row, "Filter_SelectedBeforeConfig", TableFilter IsNot Nothing)
                                    SetFilterSelectedValues(Table, row, PortalFilter, FilterSelected)
                                    If FilterSelected Then
                                        MarkToExpand(Table, PortalFilter.FilterID)
                                    End If
                                End If
                            Catch ex As Exception
                                Me.GetInteractive(Of IInteractive).OnException(New BW2Exception(ex.Message), Nothing)
                            End Try
                        End If
                    Next
                Next
            End If
        End If
        ' Sorting only happens when there are at least two rows.
        If Table.RowCount > 1 Then
            Table.SortIndexes.Add("Filter_SortKey", False, SortAsDataTypes.asNormal)
            Table.SortIndexes.Sort()
        End If
        ' Every top-level node is expanded.
        For i As Integer = 0 To Table.RowCount - 1
            Dim filterID As Long = CLng(Table.GetValue(i, "Filter_Parent_Filter_ID"))
            If filterID = 0 Then
                MarkToExpand(Table, CLng(Table.GetValue(i, "Filter_ID")))
            End If
        Next
        Return Table
    End Function

    ''' <summary>
    ''' Appends a row and returns its index. Group rows are not selectable; an empty PictureKey
    ''' becomes "properties", and an empty caption is looked up by CaptionKey. IsToBrowse filters
    ''' get "..." appended (for example "Project..."), the marker OnControlEvent checks.
    ''' </summary>
    Private Function AddFilter(tb As Table, sf As SimpleSQLFilter, IsGroup As Boolean) As Integer
        tb.Rows.Add(1)
        Dim newRow As Integer = tb.RowCount - 1
        tb.SetValue(newRow, "Filter_ID", sf.FilterID)
        tb.SetValue(newRow, "Filter_BOID", sf.FilterBOID)
        tb.SetValue(newRow, "Filter_Parent_Filter_ID", sf.GroupID)
        tb.SetValue(newRow, "Filter_ExtKey", "")
        tb.SetValue(newRow, "Filter_SortKey", sf.SortKey)
        If sf.IsToBrowse Then
            tb.SetValue(newRow, "Filter_BrowsePictureKey", "browse")
        End If
        tb.SetValue(newRow, "Filter_IsSelectable", Not IsGroup)
        tb.SetValue(newRow, "Filter_FilterID", sf.FilterID)
        tb.SetValue(newRow, "Filter_Type", CInt(sf.FilterType))
        Dim pictureKey As String = sf.PictureKey
        If pictureKey = "" Then pictureKey = "properties"
        tb.SetValue(newRow, "Filter_PictureKey", pictureKey)
        Dim caption As String = sf.Caption
        If caption = "" Then caption = GetCaptionByKey(sf.CaptionKey)
        If sf.IsToBrowse Then
            caption = caption & "..."
        End If
        tb.SetValue(newRow, "Filter_Caption", caption)
        Return newRow
    End Function

    ''' <summary>
    ''' Adds the row of sf's group once per table, tracked in GroupsAdded, then recurses through
    ''' each group's GroupID until a group with GroupID 0, so every ancestor has a row. The result
    ''' is the index of the outermost group's row, or -1 if that row already existed.
    ''' </summary>
    Private Function AddGroupFilter(tb As Table, sf As SimpleSQLFilter, GroupsAdded As List(Of SimpleSQLFilter)) As Integer
        Dim itemIndex As Integer = -1
        Dim GroupFilter As SimpleSQLFilter = m_FilterToolbar.GetFilterFromDB(sf.GroupID)
        If Not GroupsAdded.Contains(GroupFilter) Then
            itemIndex = AddFilter(tb, GroupFilter, True)
            GroupsAdded.Add(GroupFilter)
        End If
        If GroupFilter.GroupID <> 0 Then
            'kann nur ein rekursiver aufruf sein, der immer alle filter der ganzen baumstruktur hinzufügt
            itemIndex = AddGroupFilter(tb, GroupFilter, GroupsAdded)
        End If
        Return itemIndex
    End Function

    ''' <summary>
    ''' Turns a row created by AddFilter into a value row. Unless the filter is an inlined browse
    ''' filter, its parent becomes the filter itself so the value nests under the filter row.
    ''' Filter_ID is set to the row index, so several values of one filter get distinct node keys.
    ''' </summary>
    Private Sub SetFilterSelectedValues(tb As Table, rIndex As Integer, sf As SimpleSQLFilter, IsSelected As Boolean, Optional ExtID As Long = 0)
        tb.SetValue(rIndex, "Filter_FilterID", sf.FilterID)

        If Not (sf.IsBrowseFilterType AndAlso sf.BrowseExpand AndAlso sf.BrowseInlined) Then tb.SetValue(rIndex, "Filter_Parent_Filter_ID", sf.FilterID)
        tb.SetValue(rIndex, "Filter_BrowsePictureKey", "")
        tb.SetValue(rIndex, "Filter_Selected", IsSelected)

        If sf.IsRangeFilterType Then
            tb.SetValue(rIndex, "Filter_ID", rIndex)
            Dim Caption As String = ""
            m_FilterToolbar.ReplaceRangeSQL(sf, Caption)
            tb.SetValue(rIndex, "Filter_Caption", Caption)

            Dim rv1 As Object = Nothing
            Dim rv2 As Object = Nothing
            m_FilterToolbar.GetRangeValues(sf, rv1, rv2)
            Select Case sf.Datatype
                Case FilterDatatype.Number
                    ' Number ranges are stored as "low;high"; for example bounds 5 and 10 give
                    ' "5;10".
                    tb.SetValue(rIndex, "Filter_ExtKey", CDec(rv1) & ";" & CDec(rv2))
                Case FilterDatatype.Date
                    Dim Value As String = ""
                    ' Date bounds are stored as tick counts, and a missing bound is left out of
                    ' the string.
                    If rv1 IsNot Nothing Then Value = CStr(CDate(rv1).Ticks)
                    If rv2 IsNot Nothing Then Value = Value & ";" & CDate(rv2).Ticks
                    tb.SetValue(rIndex, "Filter_ExtKey", Value)
                Case FilterDatatype.Text
                    tb.SetValue(rIndex, "Filter_ExtKey", CStr(rv1))
            End Select
        ElseIf sf.IsBrowseFilterType Then
            'ExtKey can be single or multiple id in filter
            Dim SortKey As String = ""
            Dim CurrentExtID As Long = ExtID
            ' The ExtID argument wins; otherwise a numeric ExtKey is used. A list such as "12,34"
            ' is not numeric, leaves 0 and selects the multi-ID branch.
            If CurrentExtID = 0 AndAlso IsNumeric(sf.ExtKey) Then CurrentExtID = CLng(sf.ExtKey)

            If CurrentExtID = 0 Then
                tb.SetValue(rIndex, "Filter_ID", rIndex)
                tb.SetValue(rIndex, "Filter_ExtKey", sf.ExtKey)
                tb.SetValue(rIndex, "Filter_Caption", GetCaptionByKey("MultipleObjects"))

                SortKey = CStr(tb.GetValue(rIndex, "Filter_Caption"))
                Dim StrSplitIDs() As String = Split(sf.ExtKey, ",")

                Dim Tooltip As String = ""
                ' The tooltip lists the long text of each cached ID in the list, one per line. A
                ' non-numeric part makes CLng throw, and the callers catch that.
                For j As Integer = 0 To StrSplitIDs.GetUpperBound(0)
                    If Portal.Cache.IsCached(CLng(StrSplitIDs(j))) Then
                        If Tooltip <> "" Then Tooltip = Tooltip & vbNewLine
                        Tooltip = Tooltip & Portal.Cache.GetItemTextLong(CLng(StrSplitIDs(j)))
                    End If
                Next
                tb.SetValue(rIndex, "Filter_Tooltip", Tooltip)
            Else
                tb.SetValue(rIndex, "Filter_ID", rIndex)
                tb.SetValue(rIndex, "Filter_ExtKey", CStr(CurrentExtID))
                SortKey = CStr(CurrentExtID)
                ' Uncached IDs keep the caption from AddFilter and sort by the ID string; a
                ' missing item picture falls back to the picture of the item's BO.
                If Portal.Cache.IsCached(CurrentExtID) Then
                    tb.SetValue(rIndex, "Filter_Caption", Portal.Cache.GetItemTextMedium(CurrentExtID))
                    Dim PictureKey As String = Portal.Cache.GetItemTextPictureName(CurrentExtID)
                    If PictureKey = "" Then PictureKey = Portal.Cache.GetItemTextPictureName(Portal.Cache.GetItemBOID(CurrentExtID))
                    tb.SetValue(rIndex, "Filter_PictureKey", PictureKey)
                    SortKey = Portal.Cache.GetItemTextDropDown(CurrentExtID)
                End If

            End If

            ' Inlined values sit among their group's siblings, so the filter's own SortKey is
            ' prefixed; for example "B" and "Smith" give "B:Smith".
            If sf.BrowseInlined Then
                SortKey = sf.SortKey & ":" & SortKey
            End If
            tb.SetValue(rIndex, "Filter_SortKey", SortKey)
        End If
    End Sub

    ''' <summary>
    ''' Appends rows for the user's browse choice straight into the grid's inner table; the caller
    ''' then shows them with RefreshDataLocal. A Nothing filter or grid does nothing, and any row
    ''' whose values fail to set is deleted again after the error is reported.
    ''' </summary>
    Public Sub BrowseFilter(TG As TreeGrid, sf As SimpleSQLFilter)
        If sf IsNot Nothing AndAlso TG IsNot Nothing Then
            Dim tb As Table = TG.InnerTable
            If sf.IsRangeFilterType Then
                ' A Nothing result from BrowseRangeFilter adds no row.
                Dim filter As SimpleSQLFilter = m_FilterToolbar.BrowseRangeFilter(sf)
                If filter IsNot Nothing Then
                    Dim rowIndex As Integer = AddFilter(tb, filter, False)
                    Try
                        SetFilterSelectedValues(tb, rowIndex, filter, True)
                        MarkToExpand(tb, filter.FilterID)
                    Catch ex As Exception
                        tb.DeleteRow(rowIndex)
                        Me.GetInteractive(Of IInteractive).OnException(New BW2Exception(ex.Message), Nothing)
                    End Try
                End If
            ElseIf sf.IsToBrowse Then
                Dim TouBrowse() As Long = m_FilterToolbar.BrowseFilter(sf)
                If TouBrowse IsNot Nothing AndAlso TouBrowse.Length > 0 Then
                    ' With the threshold at 5, three IDs give three rows and eight IDs give one
                    ' "MultipleObjects" row; with the threshold at 0, only a single ID gets its
                    ' own row.
                    If TouBrowse.Length = 1 OrElse (m_GroupFilterFromCount > 0 AndAlso TouBrowse.Length <= m_GroupFilterFromCount) Then
                        For Each ExtID As Long In TouBrowse
                            ' The index is cleared before each lookup so rows added earlier in
                            ' this loop are found; a pair of parent ID and ExtKey already present
                            ' is skipped.
                            tb.ClearIndex()
                            If tb.GetMultiKeyIndex("Filter_Parent_Filter_ID", "Filter_ExtKey").GetRowIndex(sf.FilterID, CStr(ExtID)) < 0 Then
                                Dim RowIndex As Integer = AddFilter(tb, sf, False)
                                Try
                                    SetFilterSelectedValues(tb, RowIndex, sf, True, ExtID)
                                Catch ex As Exception
                                    tb.DeleteRow(RowIndex)
                                    Me.GetInteractive(Of IInteractive).OnException(New BW2Exception(ex.Message), Nothing)
                                End Try
                            End If
                        Next
                    Else
                        Dim FilterCpy As SimpleSQLFilter = CType(sf.Clone(), SimpleSQLFilter)
                        FilterCpy.ExtKey = TextConverter.Join(TouBrowse, ",")
                        Dim rowIndex As Integer = AddFilter(tb, FilterCpy, False)
                        Try
                            SetFilterSelectedValues(tb, rowIndex, FilterCpy, True)
                        Catch ex As Exception
                            tb.DeleteRow(rowIndex)
                            Me.GetInteractive(Of IInteractive).OnException(New BW2Exception(ex.Message), Nothing)
                        End Try
                    End If
                    ' Marks the filter node so the new value rows are visible after the next
                    ' AfterRefreshingData.
                    MarkToExpand(tb, sf.FilterID)
                End If
            End If
        End If
    End Sub

    Private Sub MarkToExpand(tb As Table, ParentID As Long)
        ' ID 0 means top level and is ignored, as are IDs already in the list.
        If ParentID <> 0 AndAlso Not m_ParentIDsToExpand.Contains(ParentID) Then m_ParentIDsToExpand.Add(ParentID)
    End Sub

    ''' <summary>
    ''' A filter belongs to the group type when its own group or any ancestor group has that
    ''' GridFilter_FilterGroupType_ID. For example, a filter in group A whose parent B has type T
    ''' fails on A, moves to B and matches. Filters with GroupID 0 belong to no group.
    ''' </summary>
    Private Function FillFilterGroup(FilterGroupTypeID As Long) As List(Of SimpleSQLFilter)
        Dim FilterGroup As New List(Of SimpleSQLFilter)
        If m_FiltersAvailable IsNot Nothing Then
            For Each Filter As SimpleSQLFilter In m_FiltersAvailable
                Dim AddFilter As Boolean = False
                If Filter.GroupID <> 0 Then
                    Dim ProbeGroupFilterID As Long = Filter.GroupID
                    Dim ProbeGroupFilterGroupType As Long = Portal.Cache.GetItemID(ProbeGroupFilterID, "[{GridFilter_FilterGroupType_ID}]")
                    Do While ProbeGroupFilterID <> 0
                        If FilterGroupTypeID = ProbeGroupFilterGroupType Then
                            AddFilter = True
                            Exit Do
                        Else
                            ProbeGroupFilterID = Portal.Cache.GetItemID(ProbeGroupFilterID, "[{GridFilter_Group_GridFilter_ID}]")
                            ProbeGroupFilterGroupType = Portal.Cache.GetItemID(ProbeGroupFilterID, "[{GridFilter_FilterGroupType_ID}]")
                        End If
                    Loop
                End If
                If AddFilter Then
                    FilterGroup.Add(Filter)
                End If
            Next
        End If

        Return FilterGroup
    End Function

    ''' <summary>
    ''' Every row that is selected now, or was selected in the snapshot, becomes a clone of the
    ''' group's filter carrying the row's ExtKey and its current Selected flag. Rows whose FilterID
    ''' is not in the group are skipped, and only the first matching filter is used.
    ''' </summary>
    Private Function GetFilterGroupSelectedFilters(TGName As String, Filters As List(Of SimpleSQLFilter), FiltersToDelete As List(Of SimpleSQLFilter)) As List(Of SimpleSQLFilter)
        Dim FilterGroupSelectedFilters As New List(Of SimpleSQLFilter)
        If Filters IsNot Nothing Then
            Dim TG As TreeGrid = CType(Host(TGName), TreeGrid)
            If TG IsNot Nothing Then
                Dim tb As Table = TG.InnerTable
                If tb IsNot Nothing Then
                    For i As Integer = 0 To tb.RowCount - 1
                        Dim Selected As Boolean = CBool(tb.GetValue(i, "Filter_Selected"))
                        Dim BeforeSelected As Boolean = CBool(tb.GetValue(i, "Filter_SelectedBeforeConfig"))
                        If Selected OrElse BeforeSelected Then
                            Dim FilterID As Long = CLng(tb.GetValue(i, "Filter_FilterID"))
                            For Each FilterForGroup As SimpleSQLFilter In Filters
                                If FilterForGroup.FilterID = FilterID Then
                                    Dim FilterCpy As SimpleSQLFilter = CType(FilterForGroup.Clone, SimpleSQLFilter)
                                    FilterCpy.ExtKey = CStr(tb.GetValue(i, "Filter_ExtKey"))
                                    FilterCpy.Selected = Selected

                                    If BeforeSelected OrElse Selected Then ' DAs wieder entselektierte filter nicht als selektiert anzeigen!!!
                                        FilterGroupSelectedFilters.Add(FilterCpy)
                                    Else
                                        FiltersToDelete.Add(FilterCpy)
                                    End If
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                End If
            End If
        End If
        Return FilterGroupSelectedFilters
    End Function

    ''' <summary>
    ''' Setting the toolbar starts InitConfiguration, which fills all group and selection state.
    ''' </summary>
    Public Property FilterToolbar As FilterToolbar
        Get
            Return m_FilterToolbar
        End Get
        Set(Value As FilterToolbar)
            m_FilterToolbar = Value
            InitConfiguration()
        End Set
    End Property

    ''' <summary>
    ''' Collects rows from every group grid first, so the toolbar is changed in one
    ''' ChangeFilterSelection call.
    ''' </summary>
    Private Sub ApplyFilters()
        Dim FiltersToDelete As New List(Of SimpleSQLFilter)
        Dim FiltersSelected As New List(Of SimpleSQLFilter)
        For Each filterGroup As String In m_FilterGroups.Keys
            FiltersSelected.AddRange(GetFilterGroupSelectedFilters(filterGroup, m_FilterGroups(filterGroup), FiltersToDelete))
        Next
        ChangeFilterSelection(FiltersSelected, FiltersToDelete)
    End Sub

    Private Sub ClearFilters()
        Dim FiltersToDelete As New List(Of SimpleSQLFilter)

        ' Live entries not equal to any snapshot entry under List.Contains are removed; the
        ' snapshot is then applied again and the grids are rebuilt from it.
        For Each sf As SimpleSQLFilter In m_FiltersCurrentlySelected
            If Not m_FiltersSelected.Contains(sf) Then
                FiltersToDelete.Add(sf)
            End If
        Next

        ChangeFilterSelection(m_FiltersSelected, FiltersToDelete)

        ResetTableSelection()
    End Sub

    Private Sub ResetToStandardFilters()
    End Sub

    ''' <summary>
    ''' Toolbar updates stay suspended through all changes and are resumed in Finally, even when a
    ''' call throws. Removals run first, then InactivateFilterSelection, and after that filters with
    ''' Selected false get no further call.
    ''' </summary>
    Private Sub ChangeFilterSelection(Filters As List(Of SimpleSQLFilter), FiltersToDelete As List(Of SimpleSQLFilter))
        m_FilterToolbar.SuspendUpdate()
        Try
            If FiltersToDelete IsNot Nothing Then
                For Each FilterToDelete As SimpleSQLFilter In FiltersToDelete
                    m_FilterToolbar.RemoveFilterFromSelection(FilterToDelete)
                Next
            End If

            m_FilterToolbar.InactivateFilterSelection()

            For Each PortalFilter As SimpleSQLFilter In Filters
                If m_FiltersCurrentlySelected.Contains(PortalFilter) Then
                    If PortalFilter.Selected Then
                        ' IndexOf finds the entry of m_FiltersCurrentlySelected equal to the copy,
                        ' and the toolbar is given that entry instead of the copy.
                        Dim CurrentlySelectedFilter As SimpleSQLFilter = m_FiltersCurrentlySelected.Item(m_FiltersCurrentlySelected.IndexOf(PortalFilter))
                        m_FilterToolbar.ChangeFilterSelection(CurrentlySelectedFilter)
                    End If
                Else
                    If PortalFilter.Selected Then
                        m_FilterToolbar.AddFilterToSelection(PortalFilter)
                    End If
                End If
            Next
        Finally
            m_FilterToolbar.ResumeUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' m_IgnoreSelection stays set while every grid rebuilds, so rows reflect the opening snapshot;
    ''' Finally clears it.
    ''' </summary>
    Private Sub ResetTableSelection()
        Try
            m_IgnoreSelection = True
            For Each TGName As String In m_FilterGroups.Keys
                Dim TG As TreeGrid = CType(Host(TGName), TreeGrid)
                If TG IsNot Nothing Then
                    TG.RefreshDataLocal()
                End If
            Next
        Finally
            m_IgnoreSelection = False
        End Try
    End Sub

    ''' <summary>
    ''' Keys are grid names, "TGCommonUsed" or "TG" plus the translation ID, and each value holds
    ''' the filters of that group; only groups with filters are present.
    ''' </summary>
    Private m_FilterGroups As New Dictionary(Of String, List(Of SimpleSQLFilter))
    ''' <summary>
    ''' Translation rows of the filter groups, ordered by code; row 0 is the common group.
    ''' </summary>
    Private m_FilterGroupsTable As Table = Nothing
    Private m_FiltersAvailable As List(Of SimpleSQLFilter)
    ''' <summary>
    ''' Clones of the selection taken in InitSelectedFilters; the baseline for resets and
    ''' Filter_SelectedBeforeConfig.
    ''' </summary>
    Private m_FiltersSelected As New List(Of SimpleSQLFilter)
    ''' <summary>
    ''' The toolbar's selected-filter list as returned in InitSelectedFilters; matched with Contains
    ''' and IndexOf when applying.
    ''' </summary>
    Private m_FiltersCurrentlySelected As List(Of SimpleSQLFilter)
    Private m_FilterToolbar As FilterToolbar = Nothing

    Private m_GroupFilterFromCount As Integer = 0
    ''' <summary>
    ''' Node IDs to expand after each grid refresh; shared by all grids and emptied only on dispose.
    ''' </summary>
    Private m_ParentIDsToExpand As New List(Of Long)

    ''' <summary>
    ''' Set while a double click is handled, so refreshes neither rebuild tables nor toggle rows.
    ''' </summary>
    Private m_IgnoreRefreshData As Boolean = False
    ''' <summary>
    ''' Set during ResetTableSelection so rebuilt tables follow the snapshot.
    ''' </summary>
    Private m_IgnoreSelection As Boolean = False

End Class
End Namespace
