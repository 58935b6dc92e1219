' Provides the filter toolbar that shows, selects and combines saved SQL filter definitions for a
' filterable parent control. Filter definitions are read from the item cache by FillFromDB and
' GetFilterFromDB, sorted by AddFilter into the normal, custom and compact-mode lists, and shown
' as menu items. User picks are cloned into m_SelectedFilters, with placeholders resolved, and
' recorded in a most-recent history. The Visible flag switches between the full toolbar
' (m_SelectedFilters) and compact mode, where one pick from m_CompactModeFilters is made through a
' drop-down. Every mutation sets m_selectionChanged and runs inside SuspendUpdate/ResumeUpdate, so
' listeners get one SelectedFilterChanged when updating resumes; SelectedFiltersSQL then turns the
' active selection into one WHERE fragment.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Global
Imports Nortavex.Diagnostics.Extensions

Namespace Controls
    Partial Public Class FilterToolbar
        Inherits SimpleToolBar

        ''' <summary>
        ''' Shared by all toolbar instances; only LoadUserSettings writes to it, with the
        ''' user-settings path and control context.
        ''' </summary>
        Private Shared ReadOnly tsFilterToolbar As New TraceSource("Client.Controls")

        ''' <summary>
        ''' The cell index fields use -1 to mean the cell has not been created yet; InitCells tests
        ''' m_cellSelectedFilterIx against this to run its one-time setup.
        ''' </summary>
        Private m_cellFilterIx As Integer = -1
        Private m_cellCustomFilterIx As Integer = -1
        Private m_cellSelectedFilterIx As Integer = -1
        Private m_cellHistoryFilterIx As Integer = -1
        Private m_cellFilterConfigurationIx As Integer = -1
        ''' <summary>
        ''' Three cell indexes for the shortcut buttons, allocated together with m_FilterShortcusts
        ''' in InitCells; slot 0, 1 and 2 pair with the FilterIdentifiers, FilterAddresses and
        ''' FilterContacts menu items.
        ''' </summary>
        Private m_cellFilterShortcuts() As Integer
        ''' <summary>
        ''' The filter behind each shortcut slot, filled by AddFilter from the first matching
        ''' definition; a Nothing slot makes a shortcut click do nothing.
        ''' </summary>
        Private m_FilterShortcusts() As SimpleSQLFilter
        ''' <summary>
        ''' Pending-notification flag: mutators set it, and whoever resumes updating last while not
        ''' suspended clears it and raises SelectedFilterChanged, so a batch of changes yields one
        ''' event.
        ''' </summary>
        Private m_selectionChanged As Boolean = False

        ''' <summary>
        ''' All toolbar-eligible definitions (system, custom, range and browse types) loaded by
        ''' FillFromDB for the parent's filter keys; it is the base list that CheckFilters validates
        ''' restored selections against.
        ''' </summary>
        Private m_Filters As New List(Of SimpleSQLFilter)
        Private m_CustomFilters As New List(Of SimpleSQLFilter)
        ''' <summary>
        ''' Definitions of the compact-mode filter item type; their Selected flags mark which one is
        ''' active while the toolbar is hidden.
        ''' </summary>
        Private m_CompactModeFilters As New List(Of SimpleSQLFilter)
        ''' <summary>
        ''' Selected entries are clones of definitions, with ID-column placeholders already
        ''' resolved; an entry can stay in the list with Selected = False, and only selected entries
        ''' take part in SelectedFiltersSQL.
        ''' </summary>
        Private m_SelectedFilters As New List(Of SimpleSQLFilter)
        ''' <summary>
        ''' Clones of the compact-mode pick that get persisted; AddCompactModeFilterToSelection
        ''' keeps it to at most one entry, and InitCompactMode maps it back onto
        ''' m_CompactModeFilters.
        ''' </summary>
        Private m_SelectedCompactModeFilters As New List(Of SimpleSQLFilter)
        ''' <summary>
        ''' Most-recent-first list capped at 10 entries by AddFilterToHistory.
        ''' </summary>
        Private m_HistoryFilters As New List(Of SimpleSQLFilter)
        ''' <summary>
        ''' Item-type IDs looked up from fixed GUIDs in the constructor; AddFilter compares a
        ''' definition's FilterBOID with m_FilterCompactModeBOID to route it to compact mode.
        ''' </summary>
        Private m_FilterBOID As Long = 0
        Private m_FilterCompactModeBOID As Long = 0
        ''' <summary>
        ''' Cached from the parent by InitToolbar/InitCompactMode; ReplaceSQL substitutes it, so
        ''' placeholders resolve to an empty string before those run.
        ''' </summary>
        Private m_IDColumn As String = ""
        Private m_Keys As String = ""
        Private interactive As IInteractive
        Private filterToolbarSavedFiltersMenuItem As Toolbars.FilterToolbarSavedFiltersMenuItem
        ''' <summary>
        ''' When True, OnSaveUserSettings writes nothing, so the last saved history and selection
        ''' survive this session.
        ''' </summary>
        Private m_SuppressSaveFilterUserSettings As Boolean = False

        Private Const FilterIdentifiers As String = "FilterIdentifier"
        Private Const FilterAddresses As String = "FilterAddresses"
        Private Const FilterContacts As String = "FilterContacts"

        ''' <summary>
        ''' Raised by NotifySelectionChanged after a batch of selection changes, once updating is no
        ''' longer suspended.
        ''' </summary>
        Public Event SelectedFilterChanged(ByVal tb As FilterToolbar)
        Public Event VisibilityChanged(ByVal tb As FilterToolbar, ByVal Visible As Boolean)

        ''' <summary>
        ''' Handlers set Cancel to True to veto deselecting or removing a filter that is already in
        ''' the selection; NotifyOnBeforeSelectionChange returns that flag.
        ''' </summary>
        Public Event OnBeforeSelectionChange(ByVal tb As FilterToolbar, ByVal sf As SimpleSQLFilter, ByRef Cancel As Boolean)

        ''' <summary>
        ''' Selects which live list GetFilters hands out.
        ''' </summary>
        Public Enum CollectionType
            Filters
            CompactModeFilters
            SelectedFilters
            HistoryFilters
            CustomFilters
        End Enum

        Public Property SuppressSaveFilterUserSetting As Boolean
            Get
                Return m_SuppressSaveFilterUserSettings
            End Get
            Set(ByVal Value As Boolean)
                m_SuppressSaveFilterUserSettings = Value
            End Set
        End Property

        ''' <summary>
        ''' Needs a container with a BusinessItem, which the interactive helper is initialised with
        ''' for error reporting.
        ''' </summary>
        Public Sub New(ByVal Container As OblaTec.BW2Browser.Forms.ControlContainer)
            MyBase.New(Container)

            interactive = Nortavex.ContainerFactory.GetItem(Of IInteractive)()
            interactive.Init(Container.BusinessItem)
            filterToolbarSavedFiltersMenuItem = New Toolbars.FilterToolbarSavedFiltersMenuItem()


            ' Both IDs are resolved once here; AddFilter and InitCompactMode compare against them
            ' later.
            m_FilterBOID = Portal.CurrentInstance.GetItemIDbyGUID("e8402f4b-5e39-41cc-b8a0-2884ba79238e")
            m_FilterCompactModeBOID = Portal.CurrentInstance.GetItemIDbyGUID("4c006c20-01a8-4682-91ca-6785475781e4")

            ' TempBrowseItems and TempAdditionalFilters are hidden staging parents:
            ' SortGroupMenuItems pulls option-group children from the former, and
            ' AddCompactModeMenuItems builds its extra drop-down entries under the latter.
            MenuItem.Add("TempBrowseItems", "")
            MenuItem.Add("TempAdditionalFilters", "")
            MenuItem.AddDropDownButton("ShowAdvancedSearch", Nothing, "TTTShowHideFilterContainer", Nothing, "filter_apply")
            MenuItem.Add("FilterConfig", "FilterConfig", "filter", "TTTFilterConfig")
            ' The three shortcut items use their constant name as both key and caption key;
            ' InitCells later places them in the shortcut cells.
            MenuItem.Add(FilterIdentifiers, FilterIdentifiers, "folder", "")
            MenuItem.Add(FilterAddresses, FilterAddresses, "Accounts", "")
            MenuItem.Add(FilterContacts, FilterContacts, "contacts", "")

        End Sub

        ''' <summary>
        ''' Settings are restored once the control is hosted, because the storage keys are built
        ''' from the parent's GUID.
        ''' </summary>
        Protected Overrides Sub OnHostInit()
            MyBase.OnHostInit()
            LoadUserSettings()
        End Sub

        Protected Overrides Sub OnDispose()
            ' With On Error Resume Next, a failure in the base disposal or the menu item's
            ' disposal does not stop the remaining steps.
            On Error Resume Next
            MyBase.OnDispose()

            filterToolbarSavedFiltersMenuItem.Dispose()

            interactive = Nothing
        End Sub

        ''' <summary>
        ''' InitCells does its work only once, so repeated layouts just re-arrange the existing
        ''' cells.
        ''' </summary>
        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()

            InitCells()
            Arrange()
        End Sub

        ''' <summary>
        ''' Only the SelectedFilters key is checked; history and compact-mode entries do not count.
        ''' </summary>
        Public Function HasUserSettings() As Boolean
            Return UserSettings.KeyExists(Parent.GUID & "SelectedFilters")
        End Function

        ''' <summary>
        ''' Reads the three lists saved by OnSaveUserSettings under the parent's GUID. Each inner
        ''' block logs which key failed and rethrows, so the outer handler deletes all three keys
        ''' together and the next session starts from clean settings instead of failing again.
        ''' </summary>
        Protected Overridable Sub LoadUserSettings()
            Dim path As String = Parent?.GUID

            Try
                Dim tbUserSetting As Table = Nothing
                Try
                    ' GetFiltersFromTable rebuilds each entry from the current cache definition,
                    ' so a stored ID whose definition cannot be read makes this throw.
                    tbUserSetting = UserSettings.GetTable(path & "HistoryFilters")
                    m_HistoryFilters = GetFiltersFromTable(tbUserSetting)
                Catch ex As Exception
                    tsFilterToolbar.Error1(ex, $"Failed to load user settings {path}HistoryFilters for filter toolbar. Control {GUID}, item {Container?.BusinessItem}, {tbUserSetting?.ToString()}")
                    Throw
                End Try

                Try
                    tbUserSetting = Nothing
                    tbUserSetting = UserSettings.GetTable(path & "SelectedFilters")
                    m_SelectedFilters = GetFiltersFromTable(tbUserSetting)
                Catch ex As Exception
                    tsFilterToolbar.Error1(ex, $"Failed to load user settings {path}SelectedFilters for filter toolbar. Control {GUID}, item {Container?.BusinessItem}, {tbUserSetting?.ToString()}")
                    Throw
                End Try

                Try
                    tbUserSetting = Nothing
                    tbUserSetting = UserSettings.GetTable(path & "SelectedCompactModeFilters")
                    m_SelectedCompactModeFilters = GetFiltersFromTable(tbUserSetting)

                Catch ex As Exception
                    tsFilterToolbar.Error1(ex, $"Failed to load user settings {path}SelectedCompactModeFilters for filter toolbar. Control {GUID}, item {Container?.BusinessItem}, {tbUserSetting?.ToString()}")
                    Throw
                End Try

                ' SelectedFilters depends on Visible, so in compact mode it counts the Selected
                ' flags on m_CompactModeFilters, not the saved compact list that was just loaded.
                If SelectedFilters.Count > 0 Then
                    m_selectionChanged = True
                End If
                ' The restored selection is announced at once rather than through ResumeUpdate, so
                ' the parent can apply the filters when it first loads.
                If m_selectionChanged Then
                    m_selectionChanged = False
                    NotifySelectionChanged()
                End If
            Catch ex As Exception
                tsFilterToolbar.Error1(ex, "Resetting user settings for filter toolbar")
                UserSettings.RemoveValue(path & "HistoryFilters")
                UserSettings.RemoveValue(path & "SelectedFilters")
                UserSettings.RemoveValue(path & "SelectedCompactModeFilters")
            End Try
        End Sub

        ''' <summary>
        ''' Compact-mode picks are stored only while the toolbar is hidden; saving while visible
        ''' deletes them, so the next start in compact mode falls back to the defaults in
        ''' InitCompactMode.
        ''' </summary>
        Protected Overrides Sub OnSaveUserSettings()
            MyBase.OnSaveUserSettings()

            If Me.SuppressSaveFilterUserSetting = False Then

                Try
                    Dim path As String = Parent.GUID
                    UserSettings.SetValue(path & "HistoryFilters", Me.GetFiltersAsTable(m_HistoryFilters))
                    UserSettings.SetValue(path & "SelectedFilters", Me.GetFiltersAsTable(m_SelectedFilters))

                    If Visible Then
                        UserSettings.RemoveValue(path & "SelectedCompactModeFilters")
                    Else
                        UserSettings.SetValue(path & "SelectedCompactModeFilters", Me.GetFiltersAsTable(m_SelectedCompactModeFilters))
                    End If

                Catch ex As Exception
                    ' The error is logged against this control before rethrowing, so the caller
                    ' still sees the failure.
                    Application.Portal.Trace.Log(ex, Me)
                    Throw
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Persists only what is needed to rebuild a filter: its ID, ExtKey and Selected flag.
        ''' GetFiltersFromTable reloads everything else from the cache.
        ''' </summary>
        Friend Function GetFiltersAsTable(ByVal Filters As List(Of SimpleSQLFilter)) As Table
            Dim tb As New Table
            With tb
                .Columns.Add("FilterID", DataTypeEnum.tDecimal)
                .Columns.Add("ExtKey", DataTypeEnum.tString)
                .Columns.Add("Selected", DataTypeEnum.tBoolean)
            End With

            Dim filtersToStore As New List(Of SimpleSQLFilter)
            For Each f As SimpleSQLFilter In Filters
                ' Temporary filters and entries with FilterID 0 have no definition to reload, so
                ' they are left out; the table then has fewer rows than the list.
                If f.TemporaryFilterWithoutHistory = False AndAlso f.FilterID <> 0 Then
                    filtersToStore.Add(f)
                End If
            Next

            If filtersToStore.Count > 0 Then
                ' Rows are added in one block and then filled by index; an empty list gives a
                ' table with columns but no rows.
                tb.Rows.Add(filtersToStore.Count)
                For ix As Integer = 0 To filtersToStore.Count - 1
                    Dim sf As SimpleSQLFilter = filtersToStore(ix)
                    tb.SetValue(ix, "FilterID", sf.FilterID)
                    tb.SetValue(ix, "ExtKey", sf.ExtKey)
                    tb.SetValue(ix, "Selected", sf.Selected)
                Next
            End If

            Return tb
        End Function

        ''' <summary>
        ''' Mirror of GetFiltersAsTable: a Nothing or empty table yields an empty list.
        ''' </summary>
        Friend Function GetFiltersFromTable(ByVal tb As Table) As List(Of SimpleSQLFilter)
            Dim res As New List(Of SimpleSQLFilter)
            If Not (tb Is Nothing) Then
                If tb.RowCount > 0 Then
                    For ix As Integer = 0 To tb.RowCount - 1
                        Dim sf As New SimpleSQLFilter
                        sf.FilterID = tb.GetValue(ix, "FilterID")
                        ' The placeholder object is replaced by a fresh definition from the cache;
                        ' ExtKey and Selected are then restored from the row because they hold the
                        ' user's choice, not the definition.
                        sf = GetFilterFromDB(sf.FilterID)
                        sf.ExtKey = tb.GetValue(ix, "ExtKey")
                        sf.Selected = tb.GetValue(ix, "Selected")
                        res.Add(sf)
                    Next
                End If
            End If
            Return res
        End Function

        ''' <summary>
        ''' The parent must implement IFilterable; appending "" turns a Nothing column name into an
        ''' empty string.
        ''' </summary>
        Public Function GetIDColumn() As String
            If ParentControl Is Nothing Then Return ""
            Return DirectCast(ParentControl, IFilterable).IDColumn & ""
        End Function

        Public Function GetFilterKeys() As String
            If ParentControl Is Nothing Then Return ""
            Return DirectCast(ParentControl, IFilterable).FilterKeys
        End Function

        ''' <summary>
        ''' Builds a new list on every call. While the toolbar is visible it holds the Selected
        ''' entries of m_SelectedFilters; while hidden, the Selected entries of
        ''' m_CompactModeFilters. Changing the returned list does not change the selection.
        ''' </summary>
        Public ReadOnly Property SelectedFilters() As List(Of SimpleSQLFilter)
            Get
                Dim res As New List(Of SimpleSQLFilter)
                If Visible Then
                    For Each sf As SimpleSQLFilter In m_SelectedFilters
                        If sf.Selected = True Then
                            res.Add(sf)
                        End If
                    Next
                Else
                    For Each sf As SimpleSQLFilter In m_CompactModeFilters
                        If sf.Selected = True Then
                            res.Add(sf)
                        End If
                    Next
                End If
                Return res
            End Get
        End Property

        ''' <summary>
        ''' Looks in the same list as SelectedFilters and returns the first selected entry with this
        ''' ID; when nothing matches, the function falls through and returns Nothing.
        ''' </summary>
        Public Function GetSelectedFilterByID(ByVal FilterID As Long) As SimpleSQLFilter
            If Visible Then
                For Each sf As SimpleSQLFilter In m_SelectedFilters
                    If sf.FilterID = FilterID AndAlso sf.Selected Then
                        Return sf
                    End If
                Next
            Else
                For Each sf As SimpleSQLFilter In m_CompactModeFilters
                    If sf.FilterID = FilterID AndAlso sf.Selected Then
                        Return sf
                    End If
                Next
            End If
        End Function

        ''' <summary>
        ''' Like GetSelectedFilterByID, but also requires the same ExtKey, which tells apart several
        ''' picks of one browse or range definition.
        ''' </summary>
        Public Function GetSelectedFilter(ByVal sf As SimpleSQLFilter) As SimpleSQLFilter
            If Visible Then
                For Each s1 As SimpleSQLFilter In m_SelectedFilters
                    If s1.FilterID = sf.FilterID AndAlso s1.ExtKey = sf.ExtKey AndAlso s1.Selected Then
                        Return s1
                    End If
                Next
            Else
                For Each s1 As SimpleSQLFilter In m_CompactModeFilters
                    If s1.FilterID = sf.FilterID AndAlso s1.ExtKey = sf.ExtKey AndAlso s1.Selected Then
                        Return s1
                    End If
                Next
            End If
        End Function

        Public Function SelectedFiltersSQL() As String
            Return SelectedFiltersSQL(Nothing)
        End Function

        ''' <summary>
        ''' Builds the WHERE fragment for the active selection. Filters without SQL are skipped, and
        ''' when filterKey is given only filters whose stored keys match it count. Filters with an
        ''' empty ORKey are joined with AND; filters sharing a non-empty ORKey are joined with OR,
        ''' wrapped in parentheses and ANDed on. Example: A (ORKey "", "x=1"), B and C (ORKey "g",
        ''' "y=2" and "z=3") give "(x=1) AND ((y=2) OR (z=3))".
        ''' </summary>
        Public Function SelectedFiltersSQL(ByVal filterKey As String) As String
            Dim res As String = ""

            ' Per browse definition, the comma-joined ExtKeys of every selected copy, so several
            ' picked objects share one IN list.
            Dim BrowseFilterList As New Dictionary(Of Long, String)
            Dim FilterList As New Dictionary(Of String, Dictionary(Of Long, SimpleSQLFilter))
            For Each sf As SimpleSQLFilter In SelectedFilters
                If sf.SQLRestriction <> "" Then
                    If Not filterKey Is Nothing Then
                        Dim Keys() As String = ReplaceSQL(filterKey).ToLower(System.Globalization.CultureInfo.InvariantCulture).Split(";".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                        Dim FilterKeys As String = Application.Portal.Cache.GetItemTextFormatted(sf.FilterID, "[{GridFilter_Keys}]")
                        If Not IsMatching(Keys, FilterKeys) Then Continue For
                    End If

                    If sf.IsBrowseFilterType Then
                        ' Example: two selected copies of browse filter 7 with ExtKeys "12" and
                        ' "15" leave "12,15" under key 7.
                        If BrowseFilterList.ContainsKey(sf.FilterID) Then
                            BrowseFilterList(sf.FilterID) = BrowseFilterList(sf.FilterID) & "," & sf.ExtKey
                        Else
                            BrowseFilterList(sf.FilterID) = sf.ExtKey
                        End If
                    End If
                    ' Within one ORKey group, a FilterID is kept only once; further browse copies
                    ' of it are covered by the combined IN list collected above.
                    If FilterList.ContainsKey(sf.ORKey) Then
                        If Not FilterList(sf.ORKey).ContainsKey(sf.FilterID) Then
                            FilterList(sf.ORKey).Add(sf.FilterID, sf)
                        End If
                    Else
                        Dim d As New Dictionary(Of Long, SimpleSQLFilter)
                        d.Add(sf.FilterID, sf)
                        FilterList(sf.ORKey) = d
                    End If
                End If
            Next

            Dim it As IEnumerator(Of String) = FilterList.Keys.GetEnumerator
            Do While it.MoveNext()
                Dim ORKey As String = it.Current
                Dim And_ As String = " AND "
                ' For the AND group the running result is the starting text, so it works whichever
                ' order the groups come in; OR groups start empty and are wrapped when finished.
                Dim resKey As String = res
                If ORKey <> "" Then
                    resKey = ""
                    And_ = " OR "
                End If

                For Each sf As KeyValuePair(Of Long, SimpleSQLFilter) In FilterList(it.Current)
                    Dim sf1 As SimpleSQLFilter = sf.Value
                    Try
                        If resKey <> "" Then
                            resKey += And_
                        End If
                        Dim p As String = ReplaceSQL(sf1.SQLRestriction)
                        ' Range filters rebuild their SQL from ExtKey through ReplaceRangeSQL; for
                        ' entries already resolved by AddRangeFilterToSelection the placeholder is
                        ' gone, and the stored SQL comes back unchanged.
                        If sf1.IsRangeFilterType Then p = ReplaceRangeSQL(sf1, "")
                        If BrowseFilterList.ContainsKey(sf1.FilterID) Then
                            Dim BrowseIDs As String = BrowseFilterList(sf1.FilterID)
                            ' Turns "IN ([{Item_ID}])" into "IN (12,15)"; the next replacement
                            ' turns "= [{Item_ID}]" into " IN (12,15)", so both written forms
                            ' accept the combined IDs.
                            p = Text.RegularExpressions.Regex.Replace(p, "(\sIN\s*\()\s*\[{Item_ID}]\s*\)", "$1" & Text.RegularExpressions.Regex.Escape(BrowseIDs) & ")", Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Singleline)
                            p = Text.RegularExpressions.Regex.Replace(p, "=\s*\[{Item_ID}]", " IN (" & Text.RegularExpressions.Regex.Escape(BrowseIDs) & ")", Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Singleline)
                        End If

                        If String.IsNullOrEmpty(p) Then
                            Throw New OblaTec.BW2Global.BW2Exception("InvalidFilter")
                        End If
                        resKey += "(" & p & ")"
                    Catch ex As Exception
                        HandleInvalidFilter(sf1)
                        interactive.OnException(New OblaTec.BW2Global.BW2Exception(ex.Message))
                        resKey += "(0=1)"
                    End Try
                Next
                If ORKey = "" Then
                    res = resKey
                ElseIf Not ORKey = "" Then
                    If Not res = "" Then
                        res += " AND "
                    End If
                    res += "(" & resKey & ")"
                End If
            Loop

            Return res
        End Function


        ''' <summary>
        ''' Returns the live list and not a copy, so callers can change the toolbar's state
        ''' directly; the configuration dialog gets the toolbar itself through FilterToolbar.
        ''' </summary>
        Public Function GetFilters(ByVal Type As CollectionType) As List(Of SimpleSQLFilter)
            Select Case Type
                Case CollectionType.Filters
                    Return m_Filters
                Case CollectionType.CompactModeFilters
                    Return m_CompactModeFilters
                Case CollectionType.SelectedFilters
                    Return m_SelectedFilters
                Case CollectionType.HistoryFilters
                    Return m_HistoryFilters
                Case CollectionType.CustomFilters
                    Return m_CustomFilters
            End Select
        End Function

        ''' <summary>
        ''' Searches compact, then normal, then custom definitions and returns the first hit;
        ''' returns Nothing when none has this ID.
        ''' </summary>
        Public Function GetFilterByID(ByVal FilterID As Long) As SimpleSQLFilter
            Dim sf As SimpleSQLFilter = GetFilterByID(m_CompactModeFilters, FilterID)
            If Not sf Is Nothing Then
                Return sf
            End If
            sf = GetFilterByID(m_Filters, FilterID)
            If Not sf Is Nothing Then
                Return sf
            End If
            sf = GetFilterByID(m_CustomFilters, FilterID)
            If Not sf Is Nothing Then
                Return sf
            End If
        End Function

        Public Function GetFilterByID(ByVal Filters As List(Of SimpleSQLFilter), ByVal FilterID As Long) As SimpleSQLFilter
            For Each sf As SimpleSQLFilter In Filters
                If sf.FilterID = FilterID Then
                    Return sf
                End If
            Next
        End Function

        ''' <summary>
        ''' Match on FilterID and ExtKey within the given list; Nothing when absent.
        ''' </summary>
        Public Function GetFilter(ByVal Filters As List(Of SimpleSQLFilter), ByVal sf As SimpleSQLFilter) As SimpleSQLFilter
            For Each sf1 As SimpleSQLFilter In Filters
                If sf1.FilterID = sf.FilterID AndAlso sf1.ExtKey = sf.ExtKey Then
                    Return sf1
                End If
            Next
        End Function

        ''' <summary>
        ''' Parses ExtKey "first;second" into typed bounds and leaves a ByRef value untouched when
        ''' its part is empty. Number: "10;20" gives 10 and 20, and a non-numeric part is ignored.
        ''' Date: each part is a tick count, and 0 ticks means no bound. Text uses only the first
        ''' part.
        ''' </summary>
        Public Sub GetRangeValues(ByVal sf As SimpleSQLFilter, ByRef Value1 As Object, ByRef Value2 As Object)
            Dim Parts() As String = Split(sf.ExtKey, ";")
            If Parts.Length > 0 Then
                Select Case sf.Datatype
                    Case FilterDatatype.Text
                        Value1 = Parts(0)
                    Case FilterDatatype.Number
                        If Parts(0) <> "" AndAlso IsNumeric(Parts(0)) Then Value1 = CDec(Parts(0))
                        If Parts.Length > 1 Then
                            If Parts(1) <> "" AndAlso IsNumeric(Parts(1)) Then Value2 = CDec(Parts(1))
                        End If
                    Case FilterDatatype.Date
                        If Parts(0) <> "" Then
                            Dim ticks As Long = CLng(Parts(0))
                            If Not ticks = 0 Then
                                Value1 = New Date(ticks)
                            End If
                        End If
                        If Parts.Length > 1 Then
                            If Parts(1) <> "" Then
                                Dim ticks As Long = CLng(Parts(1))
                                If Not ticks = 0 Then
                                    Value2 = New Date(ticks)
                                End If
                            End If
                        End If
                End Select
            End If
        End Sub

        ''' <summary>
        ''' Inverse of GetRangeValues. A Nothing number becomes 0, which ReplaceRangeSQL treats as
        ''' "no bound", so (10, Nothing) stores "10;0". Dates are stored as ticks; a missing start
        ''' with a given end gives ";ticks".
        ''' </summary>
        Public Shared Sub SetRangeValues(ByVal sf As SimpleSQLFilter, ByVal Value1 As Object, ByVal Value2 As Object)
            Select Case sf.Datatype
                Case FilterDatatype.Text
                    sf.ExtKey = CStr(Value1)
                Case FilterDatatype.Number
                    sf.ExtKey = CDec(Value1) & ";" & CDec(Value2)
                Case FilterDatatype.Date
                    Dim v1Date As Object = Value1
                    Dim v2Date As Object = Value2
                    If Not v1Date Is Nothing AndAlso CStr(v1Date) <> "" Then sf.ExtKey = CType(v1Date, Date).Ticks Else sf.ExtKey = ""
                    If Not v2Date Is Nothing AndAlso CStr(v2Date) <> "" Then sf.ExtKey &= ";" & CType(v2Date, Date).Ticks
            End Select
        End Sub

        ''' <summary>
        ''' Sets the compact-mode button's caption and icon. When visible, or when nothing is
        ''' picked, it shows the generic show/hide text; otherwise it shows the comma-joined
        ''' captions of the active picks and the first pick's picture.
        ''' </summary>
        Public Sub UpdateAdvancedFilterMenuItem(ByVal MItem As MenuItem, Optional ByVal Refresh As Boolean = True)

            If Visible Then
                MItem.CurrentCaption = GetCaptionByKey("ShowHideFilterContainer")
                MItem.PictureID = "showadvancedfilter"
            Else
                Dim FilterList As List(Of SimpleSQLFilter) = SelectedFilters
                If FilterList.Count <= 0 Then
                    MItem.CurrentCaption = GetCaptionByKey("ShowHideFilterContainer")
                    MItem.PictureID = "showadvancedfilter"
                Else
                    Dim caption As String = ""
                    Dim picKey As String = ""
                    For Each sf As SimpleSQLFilter In FilterList
                        If Not caption = "" Then caption &= ", "
                        ' A definition without a literal caption is shown through its caption key.
                        If sf.Caption = "" Then
                            caption &= GetCaptionByKey(sf.CaptionKey)
                        Else
                            caption &= sf.Caption
                        End If
                        If picKey = "" Then picKey = sf.PictureKey
                    Next
                    MItem.CurrentCaption = caption
                    MItem.PictureID = picKey
                End If
            End If

            ' Refresh rebuilds the drop-down contents. AddCompactModeMenuItems calls back here
            ' with Refresh False, which keeps the two from recursing. While the full toolbar is
            ' visible, the compact picks are unmarked first.
            If Refresh Then
                If Visible Then
                    For Each sf As SimpleSQLFilter In m_CompactModeFilters
                        sf.Selected = False
                    Next
                End If
                ' MyBase.ResumeUpdate skips the overridden ResumeUpdate, so rebuilding the
                ' drop-down does not rebuild the selected or history cells and raises no selection
                ' event.
                SuspendUpdate()
                AddCompactModeMenuItems(MItem)
                MyBase.ResumeUpdate()
            End If
        End Sub

        ''' <summary>
        ''' One-time cell construction, guarded by the null and -1 checks; it must run before
        ''' AddFilter fills shortcut slots, which is why InitToolbar, the FillFromDB caller, runs
        ''' only inside it.
        ''' </summary>
        Private Sub InitCells()
            If m_cellFilterShortcuts Is Nothing Then
                m_cellFilterShortcuts = New Integer(2) {}
                ReDim m_FilterShortcusts(2)
                For ix As Integer = 0 To 2
                    ' The shortcut cells start hidden; AddFilter makes one visible once a matching
                    ' definition arrives.
                    m_cellFilterShortcuts(ix) = AddCell(True)
                    Me(m_cellFilterShortcuts(ix)).Visible = False
                Next
                Add(MenuItem.Item(FilterIdentifiers), False, m_cellFilterShortcuts(0))
                Add(MenuItem.Item(FilterAddresses), False, m_cellFilterShortcuts(1))
                Add(MenuItem.Item(FilterContacts), False, m_cellFilterShortcuts(2))
            End If
            If m_cellSelectedFilterIx < 0 Then
                ' The first cell is hidden and the selected-filters separator cell is added,
                ' followed by the menus and the filter load.
                Me(0).Visible = False
                m_cellSelectedFilterIx = AddCell(True)
                Me(m_cellSelectedFilterIx).RenderStyle = ToolBarCellStyle.Separator
                InitMenus()
                InitToolbar()
            End If
        End Sub

        Private Sub InitMenus()
            ' The presence of DataFilter marks the submenus as already created, so repeated calls
            ' add nothing.
            If MenuItem.FindMenuItem("DataFilter") Is Nothing Then
                MenuItem.Add("DataFilter", "")
                MenuItem.Add("CustomFilter", "")
                MenuItem.Add("SelectedFilter", "")
                MenuItem.Add("FilterHistory", "FilterHistory", "filter_history", "")
                MenuItem.Item("FilterHistory").AllowDropDown = True
            End If

        End Sub

        ''' <summary>
        ''' Definitions are loaded before pruning: CheckFilters drops restored selections and
        ''' history entries whose definition is no longer offered for these keys.
        ''' </summary>
        Private Sub InitToolbar()
            SuspendUpdate()
            m_IDColumn = GetIDColumn()
            m_Keys = GetFilterKeys()
            FillFromDB(m_Keys, Me.m_FilterBOID)
            CheckFilters(m_SelectedFilters, m_Filters)
            CheckFilters(m_HistoryFilters, m_Filters)
            ResumeUpdate()
        End Sub

        ''' <summary>
        ''' Rebuilds the selected and history menus before the base resume draws them; the selection
        ''' event fires only when updating is no longer suspended, so calls nested in an outer
        ''' SuspendUpdate leave the flag for the outer ResumeUpdate.
        ''' </summary>
        Public Overrides Sub ResumeUpdate()
            UpdateSelectedFilter()
            UpdateHistoryFilter()
            MyBase.ResumeUpdate()
            If m_selectionChanged AndAlso (Not IsUpdateSuspended) Then
                m_selectionChanged = False
                NotifySelectionChanged()
            End If
        End Sub

        ''' <summary>
        ''' The extra button on a selected-filter item removes it; filters already in the selection
        ''' can be vetoed by an OnBeforeSelectionChange handler.
        ''' </summary>
        Protected Overrides Sub OnMenuItemAdditionalButtonClicked(ByVal sender As Tools.MenuItem, ByVal ButtonKey As String)
            MyBase.OnMenuItemAdditionalButtonClicked(sender, ButtonKey)

            Dim sf As SimpleSQLFilter = sender("FilterData")
            If Not sf Is Nothing Then
                ' NotifyOnBeforeSelectionChange returns Cancel, so False here means nobody
                ' objected.
                If Not m_SelectedFilters.Contains(sf) OrElse NotifyOnBeforeSelectionChange(sf) = False Then
                    RemoveFilterFromSelection(sf)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Reduces the full menu key to its last segment and then to the part before ":" to
        ''' dispatch. Compact-mode items are handled apart; otherwise the saved-filters menu may
        ''' consume the click. Any click not consumed there also reaches the base handler at the
        ''' end.
        ''' </summary>
        Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As MouseButtons)
            Dim mi As MenuItem = MenuItem.FindMenuItem(Key)
            ' Example: "A.DataFilter.DataFilter:17", with parent key "A.DataFilter", becomes
            ' "DataFilter:17", and key1(0) is "DataFilter".
            If Key.StartsWith(mi.Parent.FullKey) Then
                Key = Key.Substring(mi.Parent.FullKey.Length + 1)
            End If
            If Key.IndexOf(".") > 0 Then
                Key = Key.Substring(Key.LastIndexOf(".") + 1)
            End If
            Dim key1() As String = Split(Key, ":")
            If InStr(Key, "CompactModeFilters", CompareMethod.Text) > 0 Then
                Dim sf As SimpleSQLFilter = mi("FilterData")
                AddCompactModeFilterToSelection(sf, mi.Parent)
            Else
                If Not filterToolbarSavedFiltersMenuItem.OnMenuClick(Key) Then
                    Select Case key1(0)
                        Case "ShowAdvancedSearch"
                            ' On the drop-down button only the inner show/hide entry opens the
                            ' configuration, and only while the full toolbar shows; a plain menu
                            ' item instead toggles visibility through the event.
                            If TypeOf mi Is DropDownButtonMenuItem Then
                                Dim miInner As MenuItem = DirectCast(mi, DropDownButtonMenuItem).SelectedItem
                                If miInner.Key = "ShowAdvancedSearchInner" Then
                                    miInner.Checked = True
                                    If Visible Then
                                        ShowFilterConfiguration()
                                    End If
                                End If
                            Else
                                NotifyVisibilityChanged(Not Visible)
                            End If
                        Case "ShowAdvancedSearchInner"
                            ' Switching to the full toolbar also unchecks the first checked
                            ' compact pick, so the drop-down no longer shows it as the active
                            ' choice.
                            If Visible = False Then
                                NotifyVisibilityChanged(Not Visible)
                                mi.Checked = True
                                For Each m As MenuItem In MenuItem.Item("CompactModeFilters").GetChildren
                                    If m.Checked Then
                                        m.Checked = False
                                        Exit For
                                    End If
                                Next
                            End If
                        Case "DataFilter"
                            ' Plain filters and range filters are added as new selections (the
                            ' range one after its dialog); browse filters first let the user
                            ' choose objects.
                            If button <> MouseButtons.Left Then Exit Select
                            Dim sf As SimpleSQLFilter = mi("FilterData")
                            If sf Is Nothing Then Exit Select
                            If Not sf.IsToBrowse Then
                                ' The definition's own flags are cleared, so the menu item does
                                ' not stay checked; the selection holds a clone.
                                sf.Selected = False
                                mi.Checked = False
                                AddFilterToSelection(sf)
                            ElseIf sf.IsRangeFilterType Then
                                sf.Selected = False
                                mi.Checked = False
                                AddRangeFilterToSelection(sf)
                            Else
                                Dim IDs() As Long = BrowseFilter(sf)
                                If Not IDs Is Nothing AndAlso IDs.Length > 0 Then
                                    Dim currentPortal As Portal = Portal.CurrentInstance
                                    Dim c As Cache = currentPortal.Cache
                                    ' A registry setting caps how many browsed objects become
                                    ' separate filters.
                                    Dim maxAmountOfFilterValue = CType(currentPortal.RegistryEntry("ec64b082-3214-4b5f-a376-665f90b39a99"), Integer)
                                    ' AndAlso binds tighter than OrElse: one ID, or a positive
                                    ' limit not exceeded, gives one filter per object. With limit
                                    ' 5, three IDs give three filters and eight IDs give one
                                    ' combined filter; with a limit of 0, any multi-selection is
                                    ' combined.
                                    If IDs.Length = 1 OrElse maxAmountOfFilterValue > 0 AndAlso IDs.Length <= maxAmountOfFilterValue Then
                                        For Each id As Long In IDs
                                            Dim sf1 As SimpleSQLFilter = DirectCast(sf.Clone, SimpleSQLFilter)
                                            sf1.ExtKey = id
                                            ' Captions and tooltips are taken from the cache only
                                            ' for cached objects; otherwise the clone keeps the
                                            ' definition's captions.
                                            If c.IsCached(id) Then
                                                sf1.Caption = c.GetItemTextMedium(id)
                                                sf1.ToolTipText = c.GetItemTextLong(id)
                                                sf1.PictureKey = c.GetItemTextPictureName(c.GetItemBOID(id))
                                            End If
                                            AddFilterToSelection(sf1)
                                        Next
                                    Else
                                        Dim s As String = ""
                                        For Each id As Long In IDs
                                            If c.IsCached(id) Then
                                                If s <> "" Then s &= vbCrLf
                                                s &= c.GetItemTextLong(id)
                                            End If
                                        Next
                                        Dim sf1 As SimpleSQLFilter = DirectCast(sf.Clone, SimpleSQLFilter)
                                        ' The combined filter keeps all IDs in ExtKey,
                                        ' comma-joined, for SelectedFiltersSQL's IN substitution,
                                        ' and lists the cached object texts as its tooltip.
                                        sf1.ExtKey = TextConverter.Join(IDs, ",")
                                        sf1.ToolTipText = s
                                        sf1.CaptionKey = "MultipleObjects"
                                        AddFilterToSelection(sf1)
                                    End If
                                End If
                            End If
                        Case "SelectedFilter"
                            Dim sf As SimpleSQLFilter = mi("FilterData")
                            If sf Is Nothing Then Exit Select
                            If button <> MouseButtons.Left Then Exit Select
                            ' Toggles the filter when it is not yet in the selection or no handler
                            ' vetoes; on a veto only the item's check mark is flipped, not the
                            ' filter's selection.
                            If Not m_SelectedFilters.Contains(sf) OrElse Not NotifyOnBeforeSelectionChange(sf) Then
                                ChangeFilterSelection(sf)
                            Else
                                mi.Checked = Not mi.Checked
                            End If
                        Case FilterIdentifiers, FilterAddresses, FilterContacts
                            Dim filter As SimpleSQLFilter = Nothing
                            ' The shortcut slot follows the clicked key; shortcuts have no count
                            ' limit and always add one filter per chosen object.
                            If Not m_FilterShortcusts Is Nothing Then
                                If key1(0) = FilterIdentifiers Then
                                    filter = m_FilterShortcusts(0)
                                ElseIf key1(0) = FilterAddresses Then
                                    filter = m_FilterShortcusts(1)
                                Else
                                    filter = m_FilterShortcusts(2)
                                End If
                            End If
                            If filter Is Nothing Then Exit Select
                            Dim IDs() As Long = BrowseFilter(filter)
                            If Not IDs Is Nothing Then
                                For Each id As Long In IDs
                                    Dim sf1 As SimpleSQLFilter = DirectCast(filter.Clone, SimpleSQLFilter)
                                    sf1.ExtKey = id
                                    With Portal.CurrentInstance
                                        If .Cache.IsCached(id) Then
                                            sf1.Caption = .Cache.GetItemTextMedium(id)
                                            sf1.ToolTipText = .Cache.GetItemTextLong(id)
                                            sf1.PictureKey = .Cache.GetItemTextPictureName(.Cache.GetItemBOID(id))
                                        End If
                                    End With
                                    AddFilterToSelection(sf1)
                                Next
                            End If
                        ' History and custom entries are added as they are; AddFilterToSelection
                        ' clones them if they are not already selected.
                        Case "FilterHistory", "CustomFilter"
                            If button <> MouseButtons.Left Then Exit Select
                            Dim sf As SimpleSQLFilter = mi("FilterData")
                            If sf Is Nothing Then Exit Select
                            AddFilterToSelection(sf)
                        Case "FilterHistoryDelete"
                            If button <> MouseButtons.Left Then Exit Select
                            DeleteFilterHistory()
                        Case "FilterConfig"
                            ShowFilterConfiguration()
                    End Select
                    MyBase.OnMenuItemClick(Key, button)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds the menu children under miKey from coll and, when cellIx is not -1, also
        ''' refills that toolbar cell, sorted unless DoSort is False. Each item's ShowCaption value
        ''' decides whether its text shows in the cell.
        ''' </summary>
        Private Sub UpdateFilterMenuItems(ByVal miKey As String, ByVal cellIx As Integer, ByVal coll As List(Of SimpleSQLFilter), Optional ByVal sel As TriState = TriState.UseDefault, Optional IgnoreSpecialIndication As Boolean = False, Optional DoSort As Boolean = True)
            If cellIx >= 0 Then
                Me(cellIx).Clear()
            End If
            AddFilterMenuItems(miKey, coll, sel, IgnoreSpecialIndication)
            If cellIx >= 0 Then
                Dim mlist() As MenuItem = {}
                If DoSort Then
                    mlist = SortFilterMenuItems(miKey)
                Else
                    mlist = MenuItem.Item(miKey).GetChildren
                End If
                For Each m As MenuItem In mlist
                    Add(m, CBool(m("ShowCaption")), cellIx)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Selected items ignore right and middle clicks; with no selection a disabled "(None)"
        ''' item keeps the cell from looking empty.
        ''' </summary>
        Private Sub UpdateSelectedFilter()
            UpdateFilterMenuItems("SelectedFilter", m_cellSelectedFilterIx, m_SelectedFilters, , True)
            Dim tbChildren() As MenuItem = MenuItem.Item("SelectedFilter").GetChildren
            For Each m As MenuItem In tbChildren
                m.DisableButtonMask = MouseButtons.Right Or MouseButtons.Middle
            Next
            If tbChildren.Length = 0 Then
                Dim ml As MenuItem = MenuItem.Item("SelectedFilter").AddInfoMenuItem("SelectedFilterNone", "(None)", "", "")
                ml.Enabled = False
                ml.Size = 30
                ml.AutoSize = True
                Add(ml, True, m_cellSelectedFilterIx)
            End If
        End Sub

        ''' <summary>
        ''' History exists only as a menu (cell -1), unsorted so the newest stays first, with a
        ''' Delete entry appended after the filters.
        ''' </summary>
        Private Sub UpdateHistoryFilter()
            UpdateFilterMenuItems("FilterHistory", -1, m_HistoryFilters, TriState.[False], True, False)
            MenuItem.Item("FilterHistory").AddSeparator()
            MenuItem.Item("FilterHistory").Add("FilterHistoryDelete", "Delete", "filter_clear", "")
        End Sub

        ''' <summary>
        ''' Option groups are filled first so that the name sort below works on complete top-level
        ''' items.
        ''' </summary>
        Private Function SortFilterMenuItems(ByVal MItemKey As String) As MenuItem()
            Dim tbBItems As MenuItem = MenuItem.Item("TempBrowseItems")
            Dim tbChildren() As MenuItem = MenuItem.Item(MItemKey).GetChildren()
            SortGroupMenuItems(tbChildren, tbBItems)
            If tbChildren.Length > 1 Then
                'werden geordnet nach Name (Kaptitel)
                Array.Sort(tbChildren, New MenuItemCompareByName)
            End If
            Return tbChildren
        End Function

        ''' <summary>
        ''' For each "OptionGroup_" item, moves the children staged under the matching
        ''' "TempOptionGroup_" key of TempBrowseItems into it, sorted by name, nested groups first,
        ''' together with their own children; the staging item is then cleared so the next rebuild
        ''' starts empty.
        ''' </summary>
        Private Sub SortGroupMenuItems(ByVal MItems() As MenuItem, ByVal TempBrowseMItem As MenuItem)
            For Each m As MenuItem In MItems
                If m.Key.StartsWith("OptionGroup_") Then
                    Dim miTemp As MenuItem = TempBrowseMItem.Item(Replace(m.Key, "OptionGroup_", "TempOptionGroup_"))
                    Dim tbChildren() As MenuItem = miTemp.GetChildren()
                    If tbChildren.Length > 0 Then
                        'Untergruppen rekursiv abarbeiten
                        SortGroupMenuItems(tbChildren, TempBrowseMItem)
                        If tbChildren.Length > 1 Then
                            'werden geordnet nach Name (Kaptitel)
                            Array.Sort(tbChildren, New MenuItemCompareByName)
                        End If
                        'die OptionGroups sortiert aufbauen
                        For Each mi As MenuItem In tbChildren
                            Dim miChildren() As MenuItem = mi.GetChildren
                            m.AddItem(mi)
                            If Not miChildren Is Nothing AndAlso miChildren.GetUpperBound(0) >= 0 Then
                                Dim miChild As MenuItem = m.Item(mi.Key)
                                For Each miC As MenuItem In miChildren
                                    miChild.AddItem(miC)
                                Next
                            End If
                        Next
                        miTemp.Clear()
                    End If
                End If

            Next

        End Sub

        ''' <summary>
        ''' Only GroupMembers filters yield IDs. A group GUID gives its readable member IDs from a
        ''' comma list; a single business-object GUID gives its own ID when it has no security group
        ''' or the user may read it; anything else yields an empty array.
        ''' </summary>
        Public Function GetBOMemberIDs(ByVal p As Portal, ByVal f As SimpleSQLFilter) As Long()
            Dim IDs() As Long = {}
            If f.FilterType = FilterType.GroupMembers Then
                If p.ConfigurationInfo.BusinessObjectGroupInfos.Exists(f.BrowseGuid) Then
                    Dim bogi As Infos.BusinessObjectGroupInfo = p.ConfigurationInfo.BusinessObjectGroupInfos(f.BrowseGuid)
                    Dim s As String = bogi.MembersIDWithReadAccess
                    If Not String.IsNullOrEmpty(s) Then
                        Dim ss() As String = s.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                        If ss.Length > 0 Then
                            ReDim IDs(ss.GetUpperBound(0))
                            For ix As Integer = 0 To ss.GetUpperBound(0)
                                IDs(ix) = CType(ss(ix), Long)
                            Next
                        End If
                    End If
                ElseIf p.ConfigurationInfo.BusinessObjectInfos.Exists(f.BrowseGuid) Then
                    Dim boi As Infos.BusinessObjectInfo = p.ConfigurationInfo.BusinessObjectInfos(f.BrowseGuid)
                    If boi.SecurityGroupGUID = "" OrElse p.User.HasPermission(boi.SecurityGroupGUID, Nortavex.ObjectModel.ItemPermission.Readable, boi) Then
                        ReDim IDs(0)
                        IDs(0) = boi.ID
                    End If
                End If
            End If
            Return IDs
        End Function

        ''' <summary>
        ''' Gets candidate IDs from group membership, all cached items of the browse type, or a
        ''' browse query with BrowseSQLRestriction, then orders them by their drop-down text using
        ''' the keys/items overload of Array.Sort.
        ''' </summary>
        Public Function GetBrowseIDs(ByVal sf As SimpleSQLFilter) As Long()
            Dim IDs() As Long = {}
            Dim p As Portal = Portal.CurrentInstance
            Dim c As Cache = p.Cache

            If sf.FilterType = FilterType.GroupMembers Then
                IDs = GetBOMemberIDs(p, sf)
            ElseIf sf.BrowseSQLRestriction = "" Then
                IDs = c.GetCachedIDs(sf.BrowseGuid)
            Else
                Dim sql As String = sf.BrowseSQLRestriction
                IDs = Container.BusinessItem.BrowseGetIDs(sf.BrowseGuid, "", "", sql, "")
            End If
            ' With no IDs the upper bound is -1, so this declares an empty array and the sort does
            ' nothing.
            Dim checkStrings(IDs.GetUpperBound(0)) As String
            For ix As Integer = 0 To IDs.GetUpperBound(0)
                checkStrings(ix) = c.GetItemTextDropDown(IDs(ix))
            Next
            System.Array.Sort(checkStrings, IDs)
            Return IDs
        End Function

        ''' <summary>
        ''' The dialog works on this toolbar through its FilterToolbar property; Finally closes it
        ''' even if showing it throws.
        ''' </summary>
        Private Sub ShowFilterConfiguration()
            Dim fc As FilterConfig = CType(Container.BusinessItem.CreateItem("5d95ef87-9952-4407-97ed-abee6f3c1ea5", False), FilterConfig)
            Try
                fc.FilterToolbar = Me
                fc.ShowDialog()
            Finally
                fc.Close()
                fc = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Registers one definition if it is active, belongs to compact mode or is shown in the
        ''' toolbar, and is public (UserID 0) or the current user's. Browse filters missing a
        ''' caption key or picture take them from the target group or business-object info.
        ''' </summary>
        Public Sub AddFilter(ByVal sf As SimpleSQLFilter)
            Dim bCompact As Boolean = (sf.FilterBOID = m_FilterCompactModeBOID)
            Dim currentPortal As Portal = Portal.CurrentInstance
            If sf.Active AndAlso (bCompact OrElse sf.VisibleInToolbar) AndAlso (sf.UserID = 0 OrElse sf.UserID = currentPortal.User.ID) Then
                If sf.IsBrowseFilterType Then
                    Dim sCaption As String = sf.BrowseGuid
                    If sf.CaptionKey = "" OrElse sf.PictureKey = "" Then
                        Dim Caption As String = ""
                        Dim PictureKey As String = ""
                        If currentPortal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(sCaption) Then
                            Dim bgi As BusinessObjectGroupInfo = currentPortal.ConfigurationInfo.BusinessObjectGroupInfos(sCaption)
                            Caption = bgi.CaptionKey
                            PictureKey = bgi.PictureKey
                        ElseIf currentPortal.ConfigurationInfo.BusinessObjectInfos.Exists(sCaption) Then
                            Dim bi As BusinessObjectInfo = currentPortal.ConfigurationInfo.BusinessObjectInfos(sCaption)
                            Caption = bi.CaptionKey
                            PictureKey = bi.PictureKey
                        End If

                        If sf.CaptionKey = "" Then sf.CaptionKey = Caption
                        If sf.PictureKey = "" Then sf.PictureKey = PictureKey
                    End If
                End If

                Dim coll As List(Of SimpleSQLFilter) = Nothing
                ' Compact definitions go to the compact list; system, custom, range and browse
                ' types go to m_Filters; anything else is not added to a list but can still fill a
                ' shortcut slot below.
                If bCompact Then
                    coll = m_CompactModeFilters
                ElseIf (sf.FilterType And FilterType.System) <> 0 OrElse (sf.FilterType And FilterType.Custom) <> 0 OrElse sf.IsRangeFilterType OrElse sf.IsBrowseFilterType Then
                    coll = m_Filters
                ElseIf (sf.FilterType And FilterType.Custom) <> 0 Then
                    coll = m_CustomFilters
                End If
                If Not coll Is Nothing Then
                    coll.Add(sf)
                End If

                ' Three fixed browse targets map to shortcut slots 0 to 2; only the first
                ' definition per slot is kept, and its cell is shown. m_FilterShortcusts must
                ' already be allocated by InitCells.
                Dim ix As Integer = -1
                If String.Compare(sf.BrowseGuid, "bb649cc9-0a13-4a78-9b3d-f13a2aff8e5b", True) = 0 Then
                    ix = 0
                ElseIf String.Compare(sf.BrowseGuid, "995837f1-b13f-4010-aef1-85d6b56b8797", True) = 0 Then
                    ix = 1
                ElseIf String.Compare(sf.BrowseGuid, "d21c2edb-6e2e-4e0a-a58a-9ef5ab80b4ab", True) = 0 Then
                    ix = 2
                End If
                If ix >= 0 Then
                    If m_FilterShortcusts(ix) Is Nothing Then
                        m_FilterShortcusts(ix) = sf
                        Me(m_cellFilterShortcuts(ix)).Visible = True
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Resolves the two ID-column placeholders, without regard to case. Example: with
        ''' m_IDColumn "Customer_ID", "[{IDColumnPrefix}]" becomes "Customer" (text before the first
        ''' underscore) and "[{IDColumn}]" becomes "Customer_ID". Appending "" keeps the result
        ''' non-Nothing.
        ''' </summary>
        Public Function ReplaceSQL(ByVal sql As String) As String
            Dim s As String = sql
            Dim IDColumn As String = m_IDColumn
            Dim SimpleIDColumn As String = IDColumn
            Dim ix As Integer = SimpleIDColumn.IndexOf("_")
            If ix >= 0 Then SimpleIDColumn = SimpleIDColumn.Substring(0, ix)
            s = Replace(s, "[{IDColumn}]", IDColumn, 1, -1, CompareMethod.Text) & ""
            s = Replace(s, "[{IDColumnPrefix}]", SimpleIDColumn, 1, -1, CompareMethod.Text) & ""
            Return s
        End Function

        ''' <summary>
        ''' Builds the range condition from ExtKey and puts it in place of "[{RangeRestriction}]" in
        ''' the definition's SQL. A readable description is appended to the ByRef Caption, which
        ''' callers here pass as a discarded "". An empty ExtKey puts an empty condition in the
        ''' placeholder.
        ''' </summary>
        Public Function ReplaceRangeSQL(ByVal sf As SimpleSQLFilter, ByRef Caption As String) As String
            Dim sql As String = ""
            If Not sf.ExtKey = "" Then
                Dim V1 As Object = Nothing
                Dim V2 As Object = Nothing
                GetRangeValues(sf, V1, V2)
                ' PropertyName may be "column" or "year:month:day" columns; the first part is used
                ' for numbers, text and time-zone checks.
                Dim Prop() As String = Split(ReplaceSQL(sf.PropertyName), ":")
                If Not Caption = "" Then Caption &= ": "
                Select Case sf.Datatype
                    Case FilterDatatype.Number
                        ' Zero counts as "no bound": "10;0" on Amount gives "Amount>=10" only, and
                        ' "10;20" gives "Amount>=10 AND Amount <=20".
                        Dim V As Decimal = CDec(V1)
                        If Not V = 0 Then
                            sql &= Prop(0) & ">=" & CDBStr(V)
                            Caption &= Application.StartItem.GetCaptionByKey("of") & " " & Format(V, "#.##")
                        End If
                        V = CDec(V2)
                        If Not V = 0 Then
                            If sql <> "" Then
                                sql &= " AND "
                                Caption &= " "
                            End If
                            sql &= Prop(0) & " <=" & CDBStr(V)
                            Caption &= Application.StartItem.GetCaptionByKey("ToDate") & " " & Format(V, "#.##")
                        End If
                    Case FilterDatatype.Date
                        If Not V1 Is Nothing Then
                            Dim D As Date = CDate(V1)
                            ' The time of day is dropped so that the lower bound starts at
                            ' midnight; it is shifted to server time when the property needs
                            ' conversion.
                            D = D.Date
                            If Application.Portal.TimeZoneConversion.IsRequiredForProperty(Prop(0)) Then
                                D = Application.Portal.TimeZoneConversion.ToServerTime(Prop(0), D)
                            End If
                            sql &= ComposeDatePropertyName(Prop) & ">=" & BusinessProperty.GetTimestamp(D, DateFormat.GeneralDate)
                            Caption &= Application.StartItem.GetCaptionByKey("of") & " " & Format(D, "Short Date")
                        End If
                        If Not V2 Is Nothing Then
                            If sql <> "" Then
                                sql &= " AND "
                                Caption &= " "
                            End If
                            Dim D As Date = CDate(V2)
                            D = D.Date
                            ' The upper bound is the next midnight with "<", so the whole end day
                            ' is included: an end of the 5th gives "< the 6th 00:00".
                            Dim d1 As Date = D.AddDays(1)
                            If Application.Portal.TimeZoneConversion.IsRequiredForProperty(Prop(0)) Then
                                d1 = Application.Portal.TimeZoneConversion.ToServerTime(Prop(0), d1)
                            End If
                            sql &= ComposeDatePropertyName(Prop) & "<" & BusinessProperty.GetTimestamp(d1, DateFormat.GeneralDate)
                            Caption &= Application.StartItem.GetCaptionByKey("ToDate") & " " & Format(CDate(V2), "Short Date")
                        End If
                    Case FilterDatatype.Text
                        Dim V As String = CStr(V1)
                        If Not V = "" Then
                            ' Text bounds become a contains-match, and single quotes are doubled
                            ' to keep the literal closed.
                            sql = sql & Prop(0) & " LIKE '%" & Replace(V, "'", "''") & "%'"
                            Caption = Caption & Application.StartItem.GetCaptionByKey("like") & " '" & V & "'"
                        End If
                End Select
            End If
            Return Replace(ReplaceSQL(sf.SQLRestriction), "[{RangeRestriction}]", sql, 1, -1, CompareMethod.Text)
        End Function

        ''' <summary>
        ''' One part returns the column as is. Two parts build the first of the month from year and
        ''' month columns, using 1900 when the year is null or below 1900. A third part adds days-1
        ''' to get the exact day.
        ''' </summary>
        Private Shared Function ComposeDatePropertyName(ByVal props() As String) As String
            If props Is Nothing OrElse props.Length = 0 Then
                Throw New ArgumentException("Date property for a range filter cannot be null or empty")
            End If

            Dim propName As String = Nothing
            If props.Length > 1 Then
                propName = $"DATEADD(MM,{props(1)}-1, DATEADD(YY, CASE WHEN {props(0)} IS NULL OR {props(0)} < 1900 THEN 1900 ELSE {props(0)} END - 1900, 0))"
                If props.Length > 2 Then
                    propName = $"DATEADD(DD,{props(2)}-1,{propName})"
                End If
            Else
                propName = props(0)
            End If

            Return propName
        End Function

        ''' <summary>
        ''' Adds every cached definition of the given item type whose stored keys match the parent's
        ''' keys; the same method loads both normal and compact definitions depending on the BOID.
        ''' </summary>
        Public Sub FillFromDB(ByVal fieldnames As String, ByVal FilterBOID As Long)
            Dim itemCache As Cache = Application.Portal.Cache
            Dim Keys() As String = ReplaceSQL(fieldnames).ToLower(System.Globalization.CultureInfo.InvariantCulture).Split(";".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
            Dim ids() As Long = itemCache.GetCachedIDs(FilterBOID)
            For Each id As Long In ids
                If Me.IsMatching(Keys, itemCache.GetItemTextFormatted(id, "[{GridFilter_Keys}]")) Then
                    AddFilter(GetFilterFromDB(id))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Copies each definition field from the item cache. A failure reading the group type is
        ''' ignored and leaves the default. The type and datatype are converted from text, so a bad
        ''' value there throws to the caller.
        ''' </summary>
        Public Function GetFilterFromDB(ByVal FilterID As Long) As SimpleSQLFilter
            Dim itemCache As Cache = Application.Portal.Cache
            Dim f As New SimpleSQLFilter
            f.Active = itemCache.GetItemBoolean(FilterID, "[{GridFilter_Active}]")
            f.FilterID = FilterID
            f.FilterBOID = itemCache.GetItemBOID(FilterID)
            Try
                f.FilterGroupTypeID = itemCache.GetItemID(FilterID, "[{GridFilter_FilterGroupType_ID}]")
            Catch
            End Try
            f.UserID = itemCache.GetItemID(FilterID, "[{GridFilter_User_ID}]")
            f.FilterType = CInt(itemCache.GetItemTextFormatted(FilterID, "[{GridFilter_Type}]"))
            f.GroupID = itemCache.GetItemID(FilterID, "[{GridFilter_Group_GridFilter_ID}]")
            f.SortKey = itemCache.GetItemTextFormatted(FilterID, "[{GridFilter_SortKey}]")
            f.WithSeperator = itemCache.GetItemBoolean(FilterID, "[{GridFilter_WithSeperator}]")
            f.VisibleInToolbar = itemCache.GetItemBoolean(FilterID, "[{GridFilter_VisibleInToolbar}]")
            f.ShowIconOnly = itemCache.GetItemBoolean(FilterID, "[{GridFilter_ShowIconOnly}]")
            f.ORKey = itemCache.GetItemTextFormatted(FilterID, "[{GridFilter_ORKey}]")
            f.Caption = itemCache.GetItemTextFormatted(FilterID, "[{GridFilter_Caption}]")
            f.CaptionKey = itemCache.GetItemTextFormatted(FilterID, "[{GridFilter_CaptionKey}]")
            f.PictureKey = itemCache.GetItemTextFormatted(FilterID, "[{GridFilter_PictureName}]")
            f.SQLRestriction = itemCache.GetItemTextFormatted(FilterID, "[{GridFilter_SQLRestriction}]")
            f.XML = itemCache.GetItemTextFormatted(FilterID, "[{GridFilter_XML}]")
            f.BrowseGuid = itemCache.GetItemTextFormatted(FilterID, "[{GridFilter_BusinessObject_Guid}]")
            f.BrowseSQLRestriction = itemCache.GetItemTextFormatted(FilterID, "[{GridFilter_BrowseSQLRestriction}]")
            f.BrowseExpand = itemCache.GetItemBoolean(FilterID, "[{GridFilter_Expand}]")
            f.BrowseInlined = itemCache.GetItemBoolean(FilterID, "[{GridFilter_Inline}]")
            f.Datatype = CType(itemCache.GetItemTextFormatted(FilterID, "[{GridFilter_Datatype}]"), FilterDatatype)
            f.PropertyName = itemCache.GetItemTextFormatted(FilterID, "[{GridFilter_PropertyName}]")

            Return f
        End Function

        ''' <summary>
        ''' An empty key list lets the parent decide (True without an IFilterable parent). Otherwise
        ''' the keys are split on ";" and lowercased, and it returns True on the first key found in
        ''' SearchParts or accepted by the parent. Example: parts {"orders"} and keys
        ''' "Orders;Invoices" give True. With no match it falls through and returns False.
        ''' </summary>
        Private Overloads Function IsMatching(ByVal SearchParts() As String, ByVal Keys As String) As Boolean
            If Keys = "" Then
                If TypeOf (ParentControl) Is IFilterable Then
                    Return DirectCast(ParentControl, IFilterable).IsMatching("")
                End If
                Return True
            End If
            Keys = ReplaceSQL(Keys)
            Dim FilterKeys() As String = Keys.ToLower(System.Globalization.CultureInfo.InvariantCulture).Split(";".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
            For ix As Integer = 0 To FilterKeys.GetUpperBound(0)
                If Array.IndexOf(SearchParts, FilterKeys(ix)) >= 0 Then
                    Return True
                ElseIf TypeOf (ParentControl) Is IFilterable AndAlso DirectCast(ParentControl, IFilterable).IsMatching(FilterKeys(ix)) Then
                    Return True
                End If
            Next
        End Function

        ''' <summary>
        ''' Removes restored entries that no longer have a definition. With an empty base list
        ''' everything goes. Browse and range entries are clones with their own ExtKey, so they are
        ''' checked by FilterID across all definition lists; others by List.Contains on the base
        ''' list. Temporary filters are always kept. Removal happens after the loop so the list is
        ''' not changed while it is being enumerated.
        ''' </summary>
        Private Sub CheckFilters(ByVal Filters As List(Of SimpleSQLFilter), ByVal BaseFilters As List(Of SimpleSQLFilter))
            If Filters.Count > 0 Then
                If BaseFilters.Count <= 0 Then
                    Filters.Clear()
                Else
                    Dim ToRemove As New List(Of SimpleSQLFilter)
                    For Each sf As SimpleSQLFilter In Filters
                        If sf.TemporaryFilterWithoutHistory = False Then
                            If sf.IsBrowseFilterType OrElse sf.IsRangeFilterType Then
                                If GetFilterByID(sf.FilterID) Is Nothing Then
                                    ToRemove.Add(sf)
                                End If
                            Else
                                If Not BaseFilters.Contains(sf) Then
                                    ToRemove.Add(sf)
                                End If
                            End If
                        End If
                    Next
                    For Each sf As SimpleSQLFilter In ToRemove
                        Filters.Remove(sf)
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' Opens the range dialog that fits the datatype, on a clone so cancelling leaves the
        ''' definition untouched; returns the edited filter on OK, and Nothing on cancel or for an
        ''' unknown datatype.
        ''' </summary>
        Public Function BrowseRangeFilter(ByVal sf As SimpleSQLFilter) As SimpleSQLFilter
            Dim FRW As FilterRangeWizard = Nothing
            Select Case sf.Datatype
                Case FilterDatatype.Date
                    FRW = CType(Application.CreateItem("5ada60cb-35e3-4f11-b522-17e5185edac6", False), FilterRangeWizard)
                Case FilterDatatype.Number
                    FRW = CType(Application.CreateItem("69f98ce6-c3f2-419d-ab47-faa40bbafe47", False), FilterRangeWizard)
                Case FilterDatatype.Text
                    FRW = CType(Application.CreateItem("109f0959-bba1-4f01-996a-1df2359e474e", False), FilterRangeWizard)
            End Select
            If Not FRW Is Nothing Then
                Dim sf1 As SimpleSQLFilter = CType(sf.Clone, SimpleSQLFilter)
                FRW.FilterInfo = sf1
                If FRW.ShowDialog = BusinessItem.BW2DialogResult.OK Then
                    Return FRW.FilterInfo
                End If
            End If
        End Function

        ''' <summary>
        ''' GroupMembers filters show a multi-select over a Key/Caption table of the members and
        ''' return Nothing when there are none; other filters browse their target type, restricted
        ''' by BrowseSQLRestriction when set.
        ''' </summary>
        Public Function BrowseFilter(ByVal sf As SimpleSQLFilter) As Long()
            Dim SQL As String = ""
            If Not sf.BrowseSQLRestriction = "" Then
                SQL = sf.BrowseSQLRestriction
            End If
            If sf.FilterType = FilterType.GroupMembers Then
                Dim p As Portal = Portal.CurrentInstance
                Dim IDs() As Long = GetBOMemberIDs(p, sf)
                If Not IDs Is Nothing AndAlso IDs.Length > 0 Then
                    Dim tb As New Table()
                    tb.Columns.Add("Key", DataTypeEnum.tDecimal)
                    tb.Columns.Add("Caption", DataTypeEnum.tString)
                    tb.Rows.Add(IDs.Length)
                    For ix As Integer = 0 To IDs.GetUpperBound(0)
                        tb.SetValue(ix, "Key", IDs(ix))
                        tb.SetValue(ix, "Caption", p.Cache.GetItemTextMedium(IDs(ix)))
                    Next
                    Return Me.Container.BusinessItem.BrowseMultiSelect(tb, SQL, Nothing, MessageBoxButton.OK)
                End If
            Else
                Return Me.Container.BusinessItem.BrowseMultiSelect(sf.BrowseGuid, SQL, "", MessageBoxButton.OK)
            End If
        End Function

        ''' <summary>
        ''' Runs once, guarded by the CompactModeFilters menu key, and not after disposal. It loads
        ''' the compact definitions and drops stale saved picks. When hidden with no pick, a
        ''' databound item gets a fixed default filter; when that is missing, the full toolbar is
        ''' shown instead.
        ''' </summary>
        Private Sub InitCompactMode()
            If Not MenuItem.KeyExists("CompactModeFilters") AndAlso Not Disposed Then
                MenuItem.Add("CompactModeFilters", "")
                m_IDColumn = GetIDColumn()
                m_Keys = GetFilterKeys()
                FillFromDB(m_Keys, m_FilterCompactModeBOID)
                CheckFilters(m_SelectedCompactModeFilters, m_CompactModeFilters)
                If Visible = False AndAlso m_SelectedCompactModeFilters.Count <= 0 Then
                    Dim filter As SimpleSQLFilter = Nothing
                    If Me.Parent.Container.BusinessItem.BusinessObject.Type = Infos.BusinessObjectInfo.ObjectType.Databound Then
                        filter = GetFilterByID(Me.Container.ControlDataProvider.Portal.GetItemIDbyGUID("df3b4a0b-f281-4f8d-b718-e58c35fc868d"))
                    End If
                    If filter Is Nothing Then
                        Visible = True
                    Else
                        filter.Selected = True
                        m_SelectedCompactModeFilters.Add(filter)
                    End If
                End If

                ' Saved picks are clones, so each is located through IndexOf in the definition
                ' list to set the Selected flag that SelectedFilters reads in compact mode.
                For Each sf As SimpleSQLFilter In m_SelectedCompactModeFilters
                    Dim ix As Integer = m_CompactModeFilters.IndexOf(sf)
                    m_CompactModeFilters(ix).Selected = True
                Next
            End If
        End Sub

        ''' <summary>
        ''' Puts the compact-mode button into cell 0 of the given toolbar; the saved-filters
        ''' controls are added only while the full toolbar is visible.
        ''' </summary>
        Public Sub AddCompactModeMenuItems(ByVal tb As ToolBar)
            Dim mi As MenuItem = MenuItem.Item("ShowAdvancedSearch")
            mi.Checked = Visible
            AddCompactModeMenuItems(mi)
            tb.Add(mi, True, 0)
            If Visible Then
                filterToolbarSavedFiltersMenuItem.AddToFilterToolbar(Me, tb)
            End If
        End Sub

        ''' <summary>
        ''' Fills the compact button's children. For a drop-down, a separator and the inner
        ''' show/hide entry are appended, and the checked pick, or the show/hide entry when visible,
        ''' becomes the button face. A plain menu gets the picks plus separator and show/hide entry
        ''' when there are any picks.
        ''' </summary>
        Public Sub AddCompactModeMenuItems(ByVal MItem As MenuItem)
            InitCompactMode()
            Dim bIsDropDownButtonMenuItem As Boolean = TypeOf (MItem) Is DropDownButtonMenuItem
            UpdateFilterMenuItems("CompactModeFilters", -1, m_CompactModeFilters, , False)
            Dim mChilds() As MenuItem = SortFilterMenuItems("CompactModeFilters")
            Dim tbOpt As MenuItem = MenuItem.Item("TempAdditionalFilters")
            tbOpt.Clear()
            If bIsDropDownButtonMenuItem Then
                ' The placeholder sits before the separator in tbOpt and is skipped when copying,
                ' so only the separator and the show/hide entry are appended.
                tbOpt.Add("OnlyThereToKeepSeparator", "")
                tbOpt.AddSeparator()
                tbOpt.Add("ShowAdvancedSearchInner", CheckBoxMenuItem.CheckBoxStyle.Button, Visible, "showhidefiltercontainer", "filter_apply", "tttshowhidefiltercontainer")
                Dim ixMItems As Integer = mChilds.GetUpperBound(0)
                ' Room for exactly two extra items: with 4 picks (upper bound 3) the array grows
                ' to upper bound 5, and slots 4 and 5 take the separator and the show/hide entry.
                ' With no picks, slots 0 and 1 are used.
                ReDim Preserve mChilds(ixMItems + 2)
                Dim ix As Integer = 1
                For Each m As MenuItem In tbOpt.GetChildren
                    If Not m.Key = "OnlyThereToKeepSeparator" Then
                        mChilds(ixMItems + ix) = m
                        ix += 1
                    End If
                Next
            End If
            ' Refresh False sets only the caption and picture, without calling back into this
            ' method.
            UpdateAdvancedFilterMenuItem(MItem, False)
            MItem.Clear()
            If bIsDropDownButtonMenuItem Then
                Dim miDropdown As DropDownButtonMenuItem = CType(MItem, DropDownButtonMenuItem)
                miDropdown.DropDownItems = mChilds
                If Visible Then
                    miDropdown.SelectedItem = tbOpt.Item("ShowAdvancedSearchInner")
                    miDropdown.ButtonItem = miDropdown.SelectedItem
                Else
                    For Each m As MenuItem In mChilds
                        If m.Checked Then
                            miDropdown.SelectedItem = m
                            miDropdown.ButtonItem = m
                            Exit For
                        End If
                    Next
                End If
            Else
                For Each m As MenuItem In mChilds
                    MItem.AddItem(m)
                Next
                If mChilds.Length > 0 Then
                    MItem.AddSeparator()
                    MItem.Add("ShowAdvancedSearchInner", CheckBoxMenuItem.CheckBoxStyle.Button, Visible, "showhidefiltercontainer", "showadvancedfilter", "tttshowhidefiltercontainer")
                End If

            End If
        End Sub

        ''' <summary>
        ''' Compact mode allows one pick: all Selected flags are cleared, the chosen definition is
        ''' marked, and a clone replaces the saved pick.
        ''' </summary>
        Public Sub AddCompactModeFilterToSelection(ByVal sf As SimpleSQLFilter, Optional ByVal MItem As MenuItem = Nothing)
            If MItem Is Nothing Then MItem = MenuItem.Item("ShowAdvancedSearch")
            If Not sf Is Nothing Then
                For Each compactFilter As SimpleSQLFilter In m_CompactModeFilters
                    compactFilter.Selected = False
                Next
                sf.Selected = True
                m_selectionChanged = True
                m_SelectedCompactModeFilters.Clear()
                Dim sf1 As SimpleSQLFilter = DirectCast(sf.Clone, SimpleSQLFilter)
                m_SelectedCompactModeFilters.Add(sf1)
                SuspendUpdate()
                AddCompactModeMenuItems(MItem)
                ' The base resume skips the overridden ResumeUpdate's event, so here visibility
                ' (hidden) is reported before the selection change when updating is not suspended.
                MyBase.ResumeUpdate()
                If Not IsUpdateSuspended AndAlso m_selectionChanged Then
                    m_selectionChanged = False
                    NotifyVisibilityChanged(False)
                    NotifySelectionChanged()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Keeps a most-recent-first list of at most 10. A filter already present moves to the
        ''' front; adding an 11th drops the oldest. Temporary filters are never recorded.
        ''' </summary>
        Public Sub AddFilterToHistory(ByVal sf As SimpleSQLFilter)
            If Not sf.TemporaryFilterWithoutHistory Then
                If m_HistoryFilters.Contains(sf) Then
                    m_HistoryFilters.Remove(sf)
                End If
                m_HistoryFilters.Insert(0, sf)
                While m_HistoryFilters.Count > 10
                    m_HistoryFilters.RemoveAt(m_HistoryFilters.Count - 1)
                End While
                InitCells()
                SuspendUpdate()
                UpdateHistoryFilter()
                ResumeUpdate()
            End If
        End Sub

        Public Sub DeleteFilterHistory()
            m_HistoryFilters.Clear()
            InitCells()
            SuspendUpdate()
            UpdateHistoryFilter()
            ResumeUpdate()
        End Sub

        ''' <summary>
        ''' A filter already in the selection is only reselected, with no history entry. A new one
        ''' is cloned with placeholders resolved, selected, appended and recorded in history.
        ''' Nothing happens when it is already selected.
        ''' </summary>
        Public Sub AddFilterToSelection(ByVal sf As SimpleSQLFilter)
            Dim sf1 As SimpleSQLFilter = Nothing
            Dim SelectedFilterChanged As Boolean = False
            If m_SelectedFilters.Contains(sf) Then
                If Not sf.Selected Then
                    SelectedFilterChanged = True
                    m_SelectedFilters(m_SelectedFilters.IndexOf(sf)).Selected = True
                End If
            Else
                SelectedFilterChanged = True
                sf1 = DirectCast(sf.Clone, SimpleSQLFilter)
                sf1.Selected = True
                sf1.SQLRestriction = ReplaceSQL(sf1.SQLRestriction)
                sf1.BrowseSQLRestriction = ReplaceSQL(sf1.BrowseSQLRestriction)
                m_SelectedFilters.Add(sf1)
            End If
            If SelectedFilterChanged Then
                m_selectionChanged = True
                InitCells()
                SuspendUpdate()
                If Not sf1 Is Nothing Then
                    AddFilterToHistory(sf1)
                End If
                UpdateSelectedFilter()
                ResumeUpdate()
            End If
        End Sub

        ''' <summary>
        ''' Same as AddFilterToSelection with the opposite state: the filter is present in the
        ''' selection but unselected, so it shows without restricting the query.
        ''' </summary>
        Public Sub AddNonActiveFilterToSelection(ByVal sf As SimpleSQLFilter)
            Dim sf1 As SimpleSQLFilter = Nothing
            Dim SelectedFilterChanged As Boolean = False
            If m_SelectedFilters.Contains(sf) Then
                If m_SelectedFilters(m_SelectedFilters.IndexOf(sf)).Selected Then
                    SelectedFilterChanged = True
                    m_SelectedFilters(m_SelectedFilters.IndexOf(sf)).Selected = False
                End If
            Else
                SelectedFilterChanged = True
                sf1 = DirectCast(sf.Clone, SimpleSQLFilter)
                sf1.Selected = False
                sf1.SQLRestriction = ReplaceSQL(sf1.SQLRestriction)
                sf1.BrowseSQLRestriction = ReplaceSQL(sf1.BrowseSQLRestriction)
                m_SelectedFilters.Add(sf1)
            End If
            If SelectedFilterChanged Then
                m_selectionChanged = True
                InitCells()
                SuspendUpdate()
                If Not sf1 Is Nothing Then
                    AddFilterToHistory(sf1)
                End If
                UpdateSelectedFilter()
                ResumeUpdate()
            End If
        End Sub

        ''' <summary>
        ''' Opens the range dialog and, on OK, stores the clone with its range SQL already resolved;
        ''' the same range definition already in the selection is ignored. Any failure while adding
        ''' removes it again and reports the error.
        ''' </summary>
        Public Sub AddRangeFilterToSelection(ByVal sf As SimpleSQLFilter)
            If Not m_SelectedFilters.Contains(sf) Then
                Dim sf1 As SimpleSQLFilter = BrowseRangeFilter(sf)
                If Not sf1 Is Nothing Then
                    Try
                        sf1.Selected = True
                        sf1.SQLRestriction = Me.ReplaceRangeSQL(sf1, "")
                        sf1.BrowseSQLRestriction = ReplaceSQL(sf1.BrowseSQLRestriction)
                        m_SelectedFilters.Add(sf1)
                        m_selectionChanged = True
                        InitCells()
                        SuspendUpdate()
                        AddFilterToHistory(sf1)
                        UpdateSelectedFilter()
                        ' The base resume is followed by an explicit notification here, once
                        ' updating is no longer suspended.
                        MyBase.ResumeUpdate()
                        If Not IsUpdateSuspended AndAlso m_selectionChanged Then
                            m_selectionChanged = False
                            NotifySelectionChanged()
                        End If
                    Catch ex As Exception
                        HandleInvalidFilter(sf1)
                        interactive.OnException(New OblaTec.BW2Global.BW2Exception(ex.Message))
                    End Try
                End If
            End If
        End Sub
        ''' <summary>
        ''' Takes a broken filter out of the selection and history so it is not restored and fails
        ''' again.
        ''' </summary>
        Private Sub HandleInvalidFilter(ByVal sf As SimpleSQLFilter)
            RemoveFilterFromSelection(sf)
            If m_HistoryFilters.Contains(sf) Then m_HistoryFilters.Remove(sf)
        End Sub

        Public Sub RemoveFilterFromSelection(ByVal sf As SimpleSQLFilter)
            If m_SelectedFilters.Contains(sf) = True Then
                m_SelectedFilters.Remove(sf)
                m_selectionChanged = True
                InitCells()
                SuspendUpdate()
                UpdateSelectedFilter()
                ResumeUpdate()
            End If
        End Sub

        ''' <summary>
        ''' Flips the entry's state in place; filters not in the selection are ignored.
        ''' </summary>
        Public Sub ChangeFilterSelection(ByVal sf As SimpleSQLFilter)
            If m_SelectedFilters.Contains(sf) = True Then
                sf.Selected = Not sf.Selected
                m_selectionChanged = True
                InitCells()
                SuspendUpdate()
                UpdateSelectedFilter()
                ResumeUpdate()
            End If
        End Sub

        ''' <summary>
        ''' Nothing is flagged or rebuilt when the selection is already empty.
        ''' </summary>
        Public Sub ClearSelection()
            If m_SelectedFilters.Count > 0 Then
                SuspendUpdate()
                m_SelectedFilters.Clear()
                m_selectionChanged = True
                InitCells()
                UpdateSelectedFilter()
                ResumeUpdate()
            End If
        End Sub

        ''' <summary>
        ''' Keeps all entries but unselects them, so they can be re-enabled one by one. The change
        ''' is flagged even when the list is empty.
        ''' </summary>
        Public Sub InactivateFilterSelection()
            For Each sf As SimpleSQLFilter In m_SelectedFilters
                sf.Selected = False
            Next
            m_selectionChanged = True
            InitCells()
            SuspendUpdate()
            UpdateSelectedFilter()
            ResumeUpdate()
        End Sub

        ''' <summary>
        ''' Stores the caller's list object itself, so later changes through either reference affect
        ''' the selection; the ResumeUpdate in Finally rebuilds the display and raises the event.
        ''' </summary>
        Public Sub SetSelectedFilters(ByVal filters As List(Of SimpleSQLFilter))
            SuspendUpdate()
            Try
                m_selectionChanged = True
                m_SelectedFilters = filters
            Finally
                ResumeUpdate()
            End Try
        End Sub

        ''' <summary>
        ''' The compact button is refreshed before listeners are told, so its caption already
        ''' matches the new selection.
        ''' </summary>
        Public Overridable Sub NotifySelectionChanged()
            If MenuItem.KeyExists("ShowAdvancedSearch") Then
                UpdateAdvancedFilterMenuItem(MenuItem.Item("ShowAdvancedSearch"), True)
            End If
            RaiseEvent SelectedFilterChanged(Me)
        End Sub

        Public Overridable Sub NotifyVisibilityChanged(ByVal Visible As Boolean)
            RaiseEvent VisibilityChanged(Me, Visible)
        End Sub

        ''' <summary>
        ''' Returns True when a handler vetoed the change.
        ''' </summary>
        Public Overridable Function NotifyOnBeforeSelectionChange(ByVal sf As SimpleSQLFilter) As Boolean
            Dim Cancel As Boolean = False
            RaiseEvent OnBeforeSelectionChange(Me, sf, Cancel)
            Return Cancel
        End Function

    End Class

End Namespace
