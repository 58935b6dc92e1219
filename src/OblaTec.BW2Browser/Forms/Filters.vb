' Keeps, per control, a history of filter selections, builds a hierarchical table of the filters
' that apply to the control's property names, and turns selected keys into captions and SQL
' conditions. SetInternalTable loads the shared filter definitions through GetMatchingFilters,
' places them under Grouping1 and Grouping2 rows, and expands property values or nested filters.
' CleanTable then prunes duplicates and empty headers, and every row gets a string key that the
' GetKey helpers later take apart. A selection key may join several row keys with ';', and
' property values with '/' or 'contains(...)'. User settings load and save the history and the
' selected key, the toolbar methods display them, and selection changes refresh the control and
' raise FilterSelectionChanged.
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global

Namespace Forms

''' <summary>
''' Holds one control's filter state: m_Filters is the usage history, m_SelectedKey the active key
''' and m_Table the hierarchy; most lookups fall back to the portal cache when m_Table is Nothing or
''' has no rows.
''' </summary>
Public Class Filters

    Private m_Control As Control

    Public ReadOnly Property Control As Control
        Get
            Return m_Control
        End Get
    End Property

    ''' <summary>
    ''' Resolves translation keys to display text; group captions, property-name captions and the
    ''' 'Values' header all go through it.
    ''' </summary>
    Private ReadOnly translationService As Nortavex.ITranslationService = Nortavex.ContainerFactory.GetItem(Of Nortavex.ITranslationService)()

    ''' <summary>
    ''' Raised after the selection or the control data changes; one SelectedFilterGUID assignment
    ''' can raise it twice when Add also refreshes.
    ''' </summary>
    Public Event FilterSelectionChanged(filters As Filters)

    ''' <summary>
    ''' Raised first in Dispose, while the fields are still set, so handlers can still read the
    ''' instance.
    ''' </summary>
    Public Event Disposed(filters As Filters)

    ''' <summary>
    ''' The numeric value ends every PropertyFilter key built by InsertSettings and is parsed back
    ''' by GetKeyCaptionChoice, so the numbers must not change.
    ''' </summary>
    Private Enum CaptionChoice
        Filter = 0
        PropertyName = 1
        GUID = 2
    End Enum

    ''' <summary>
    ''' Stored as integers in the Type column of m_Table; DeleteDuplicateFilters and GetCaption
    ''' compare against the literals 2, 3 and 6, so renumbering breaks them. Only TableFilter,
    ''' PropertyFilter and PropertyValue rows are made selectable.
    ''' </summary>
    Friend Enum Type
        TableFilter = 1
        PropertyHeader = 2
        PropertyFilter = 3
        PropertyValue = 4
        PropertyValueHeader = 5
        Grouping2 = 6
        Grouping1 = 7
    End Enum

    ''' <summary>
    ''' Read from Filter_Resolve_Type: None gives a selectable PropertyFilter row, Values lists item
    ''' values under a header, Filters nests other filters on the same property, All does both.
    ''' </summary>
    Friend Enum ResolveType
        None = 0
        Values = 1
        Filters = 2
        All = 3
    End Enum

    ''' <summary>
    ''' Read from Filter_Expand_Type, which several methods compare with the literal 1; Date expands
    ''' to no rows in ResolveProperties.
    ''' </summary>
    Friend Enum ExpandType
        BusinessObject = 1
        SQL = 2
        [Date] = 3
    End Enum

    ''' <summary>
    ''' One history entry: a selection key and when it was last used; Add caps the history and drops
    ''' entries by oldest DateTime.
    ''' </summary>
    Friend Structure FilterInfo
        Dim Key As String
        Dim DateTime As DateTime
    End Structure

    ''' <summary>
    ''' Result of AddParentsInner: the m_Table ID of a grouping row, its translation key, and for a
    ''' second-level group the key of the first-level group.
    ''' </summary>
    Private Structure HierarchyInfo
        Dim ID As Long
        Dim Name As String
        Dim Parent As String
    End Structure

    ''' <summary>
    ''' Orders FilterInfo entries by DateTime, oldest first, or newest first when Reverse is set.
    ''' </summary>
    Private Class CompareByDate
        Implements IComparer

        Dim m_Reverse As Boolean = False
        Friend Sub New(ByVal Reverse As Boolean)
            m_Reverse = Reverse
        End Sub
        Friend Overloads Function Compare(ByVal X As Object, ByVal Y As Object) As Integer
            If m_Reverse Then
                Return CType(Y, Filters.FilterInfo).DateTime.CompareTo(CType(X, Filters.FilterInfo).DateTime)
            Else
                Return CType(X, Filters.FilterInfo).DateTime.CompareTo(CType(Y, Filters.FilterInfo).DateTime)
            End If
        End Function

        ''' <summary>
        ''' Private explicit implementation so ArrayList.Sort can use the comparer while Compare
        ''' stays callable directly.
        ''' </summary>
        Private Overloads Function Compare1(ByVal X As Object, ByVal Y As Object) As Integer Implements IComparer.Compare
            Return Compare(X, Y)
        End Function
    End Class

    Private m_Portal As Portal
    Private m_Container As ControlContainer
    ''' <summary>
    ''' Hierarchy built by SetInternalTable; Nothing before the first build or when no filter
    ''' matches the control.
    ''' </summary>
    Private m_Table As Table
    ''' <summary>
    ''' FilterInfo history; both sorts reorder it in place, which also decides the row order
    ''' SaveHistory writes.
    ''' </summary>
    Private m_Filters As ArrayList = New ArrayList
    Private m_SelectedKey As String = ""
    ''' <summary>
    ''' Key applied by Init and Reset when nothing else is selected; it is assigned from outside the
    ''' class.
    ''' </summary>
    Friend m_DefaultSelectedKey As String = ""
    ''' <summary>
    ''' Settings store set by LoadUserSettings or SaveUserSettings; SaveHistory does nothing while
    ''' it is Nothing.
    ''' </summary>
    Private m_ControlUserSettings As IUserSetting = Nothing
    Private m_DefaultPictureKey As String = "filter"

    ''' <summary>
    ''' Shared by all instances: true only while a browse call in ResolveProperties runs, so nested
    ''' expansions read cached IDs instead of browsing again.
    ''' </summary>
    Private Shared m_IgnoreBrowseIDs As Boolean = False

    ''' <summary>
    ''' Container and portal are taken from the control here, so the control must already have a
    ''' container with a data provider.
    ''' </summary>
    Friend Sub New(ByVal Control As Control)
        m_Control = Control
        m_Container = Control.Container
        m_Portal = Control.Container.ControlDataProvider.Portal
    End Sub

    ''' <summary>
    ''' On Error Resume Next lets every release step run even if an earlier one fails; afterwards
    ''' m_Filters is Nothing and the instance cannot be used again.
    ''' </summary>
    Friend Sub Dispose()
        On Error Resume Next
        RaiseEvent Disposed(Me)

        If m_Table IsNot Nothing Then
            m_Table.Clear()
            m_Table = Nothing
        End If
        m_Filters.Clear()
        m_Filters = Nothing

        m_Control = Nothing
        m_Container = Nothing
        m_Portal = Nothing
        m_ControlUserSettings = Nothing
    End Sub

    ''' <summary>
    ''' Applies m_DefaultSelectedKey only when nothing is selected yet and the user settings hold no
    ''' stored selection for this control, so a saved choice, even an empty one, wins over the
    ''' default. The default enters the history without refreshing the control.
    ''' </summary>
    Friend Sub Init()
        If m_DefaultSelectedKey <> "" AndAlso m_SelectedKey = "" Then
            If Not (m_ControlUserSettings IsNot Nothing AndAlso m_ControlUserSettings.KeyExists(m_Control.GUID & "_SelectedFilterKey")) Then
                ' An invalid or unavailable default clears the selection instead.
                If m_DefaultSelectedKey <> "" AndAlso IsKeyValid(m_DefaultSelectedKey) AndAlso _
                    IsKeyAvailable(m_DefaultSelectedKey) Then

                    m_SelectedKey = m_DefaultSelectedKey
                    If m_DefaultSelectedKey <> "" AndAlso Not (Exists(m_DefaultSelectedKey)) Then
                        Dim Info As New FilterInfo With {.Key = m_SelectedKey, .DateTime = DateTime.Now}
                        Add(Info, False)
                    End If
                Else
                    m_SelectedKey = ""
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Restores history and selection, but only when the control is not filterable or its filter
    ''' toolbar exists and is visible. Entries whose keys are no longer valid or available are
    ''' skipped, and the stored history is rewritten when any was dropped or reading failed.
    ''' </summary>
    Friend Sub LoadUserSettings(ByVal ControlUserSettings As IUserSetting)
        m_ControlUserSettings = ControlUserSettings
        Dim Modified As Boolean = False

        Dim MustLoadSettings As Boolean = True
        If TypeOf (m_Control) Is IFilterableControl Then
            MustLoadSettings = _
                CType(m_Control, IFilterableControl).FilterToolbar IsNot Nothing AndAlso CType(m_Control, IFilterableControl).FilterToolbar.Visible
        End If
        If MustLoadSettings Then
            Try
                If m_ControlUserSettings.KeyExists(m_Control.GUID & "TBF_Toolbar_Used") Then
                    Dim NotUsedKeys As New ArrayList
                    Dim tb As Table
                    tb = m_ControlUserSettings.GetTable(m_Control.GUID & "TBF_Toolbar_Used")
                    ' Each stored row holds the selection key in GUID and its last use in
                    ' DateTime, as written by SaveHistory.
                    For RIndex As Integer = 0 To tb.RowCount - 1
                        Dim Key As String = tb.GetValue(RIndex, "GUID")
                        If IsKeyValid(Key) AndAlso IsKeyAvailable(Key) Then
                            Dim Info As New FilterInfo With {
                                .Key = Key,
                                .DateTime = tb.GetValue(RIndex, "DateTime")
                            }
                            Add(Info, False)
                        Else
                            NotUsedKeys.Add(Key)
                        End If
                    Next
                    If NotUsedKeys.Count > 0 Then Modified = True
                End If
            Catch ex As Exception
                m_Portal.Trace.BW2Trace(ex, Me)
                m_Filters.Clear()
                Modified = True
            End Try

            ' CleanUp runs before SaveHistory so the rewritten table holds only keys that still
            ' resolve.
            CleanUp()
            If Modified Then SaveHistory()

            If m_ControlUserSettings.KeyExists(m_Control.GUID & "_SelectedFilterKey") Then
                ' Assigned through the property setter so the stored key is validated again and
                ' FilterSelectionChanged is raised.
                SelectedFilterGUID = m_ControlUserSettings.GetString(m_Control.GUID & "_SelectedFilterKey")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the history and then the selected key under names prefixed by the control GUID;
    ''' LoadUserSettings and Init read the same two names.
    ''' </summary>
    Friend Sub SaveUserSettings(ByVal ControlUserSettings As IUserSetting)
        m_ControlUserSettings = ControlUserSettings

        SaveHistory()
        m_ControlUserSettings.SetValue(m_Control.GUID & "_SelectedFilterKey", m_SelectedKey)
    End Sub

    ''' <summary>
    ''' Stores the history as a table with GUID and DateTime columns; with an empty history an empty
    ''' table is stored, replacing any earlier one.
    ''' </summary>
    Private Sub SaveHistory()
        If m_ControlUserSettings IsNot Nothing Then
            Dim tb As New Table
            tb.Columns.Add("GUID", DataTypeEnum.tString)
            tb.Columns.Add("DateTime", DataTypeEnum.tDate)
            If Count > 0 Then
                tb.Rows.Add(Count)
                For RIndex As Integer = 0 To Count - 1
                    Dim Info As FilterInfo = Me(RIndex)
                    ' Concatenating with an empty string turns a Nothing key into an empty string.
                    tb.SetValue(RIndex, "GUID", Info.Key & "")
                    tb.SetValue(RIndex, "DateTime", Info.DateTime)
                Next
            End If
            m_ControlUserSettings.SetValue(m_Control.GUID & "TBF_Toolbar_Used", tb)
        End If
    End Sub


    ''' <summary>
    ''' Rebuilds the SavedFilters drop-down on every call: the old item is removed, entries are
    ''' sorted newest first, and a separator and a ClearSavedFilters entry close the list. The first
    ''' child becomes the selected item and supplies the tooltip unless it is the clear entry, in
    ''' which case the generic tooltip key stays.
    ''' </summary>
    Private Sub AddDropDownButton_DBFilters(ByVal TB As ToolBar, ByVal MItem As MenuItem)

        If MItem.KeyExists("SavedFilters") Then
            MItem.Item("SavedFilters").Remove()
        End If

        ' Sorting changes m_Filters itself, so the saved history order follows the most recent
        ' sort.
        If m_Filters.Count > 1 Then m_Filters.Sort(New CompareByDate(True))

        Dim DropDownMenus As Menus = New Menus(m_Container.BusinessItem, False)
        Dim CopyMenu As MenuItem = DropDownMenus.Add("DropDownMenuFilters")

        For RIndex As Integer = 0 To m_Filters.Count - 1
            Dim Info As FilterInfo = CType(m_Filters.Item(RIndex), FilterInfo)
            Dim Key As String = Info.Key
            Dim Cap As String = GetCaption(Key)
            ' The history key doubles as menu key, which lets SelectFilter read it back from the
            ' selected item; the caption also serves as tooltip.
            Dim HistoryItem As MenuItem = CopyMenu.Add(Key, Cap, "filter_history", Cap)
            HistoryItem.m_Size = 250
        Next

        CopyMenu.AddSeparator()
        CopyMenu.Add("ClearSavedFilters", "ClearSavedFilters", "filter_clear", "TTTClearSavedFilters")

        Dim SelectedItem As MenuItem = Nothing
        Dim Children() As MenuItem = CopyMenu.GetChildren
        If Children.Length > 0 AndAlso Children(0).Key <> "ClearSavedFilters" Then
            SelectedItem = Children(0)
        End If

        Dim ToolTipText As String = "TTTGridLastFilters"
        If SelectedItem IsNot Nothing Then ToolTipText = SelectedItem.CurrentToolTipText

        MItem.AddDropDownButton("SavedFilters", Children, ToolTipText, SelectedItem, "filter_history")
    End Sub


    ''' <summary>
    ''' Creates the toolbar items on first use and only updates them later: the disabled input shows
    ''' the selected caption, and ClearFilter and SavedFilters are enabled only when the history has
    ''' entries.
    ''' </summary>
    Public Sub AddToToolbar(ByVal TB As ToolBar, ByVal MItem As MenuItem)
        If Not MItem.KeyExists("FilterBrowser") Then
            MItem.Add("FilterBrowser", "SearchIn", "grid_showfilterbrowser", "TTTFilterBrowser")
        End If
        If Not MItem.KeyExists("LastSelectedFilter") Then
            MItem.AddInput("LastSelectedFilter", 150, "", "", "")
            MItem.Item("LastSelectedFilter").Enabled = False
        End If
        Dim Cap As String = GetSelectedCaption()
        Dim LastSelectedFilterMenuItem As InputMenuItem = CType(MItem.Item("LastSelectedFilter"), InputMenuItem)
        LastSelectedFilterMenuItem.Text = Cap
        LastSelectedFilterMenuItem.SetToolTipTextKey(Cap)

        Dim FiltersExists As Boolean = (Count > 0)

        If Not MItem.KeyExists("ClearFilter") Then
            MItem.Add("ClearFilter", "GridClearFilter", "filter_clear", "")
        End If
        MItem.Item("ClearFilter").Enabled = FiltersExists

        ' Must run before the Enabled assignment below because it replaces the SavedFilters item.
        AddDropDownButton_DBFilters(TB, MItem)

        MItem.Item("SavedFilters").Enabled = FiltersExists

        TB.Add(MItem.Item("FilterBrowser"))
        TB.Add(MItem.Item("LastSelectedFilter"), False)
        TB.Add(MItem.Item("ClearFilter"), False)
        TB.Add(MItem.Item("SavedFilters"), False)
    End Sub

    ''' <summary>
    ''' Handles a pick in the SavedFilters drop-down: the clear entry empties history and selection
    ''' and refreshes; any other entry is re-added with the current time, which selects it and
    ''' reloads the control.
    ''' </summary>
    Friend Sub SelectFilter(ByVal Mitem As MenuItem)

        Dim DDMItem As DropDownButtonMenuItem
        If TypeOf (Mitem) Is DropDownButtonMenuItem Then
            DDMItem = CType(Mitem, DropDownButtonMenuItem)
            If DDMItem.SelectedItem IsNot Nothing Then
                Dim Key As String
                Key = DDMItem.SelectedItem.m_Key
                If Key = "ClearSavedFilters" Then
                    Clear()
                    RefreshControlData()
                Else
                    Dim Info As New FilterInfo With {.Key = Key, .DateTime = DateTime.Now}
                    Add(Info, True)
                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' Opens the filter browser dialog created by the business item and hands it this control; on
    ''' failure the error is traced and a form already created is closed.
    ''' </summary>
    Friend Sub ShowBrowser()
        Dim FilterForm As FilterBrowser = Nothing
        Try
            FilterForm = CType(m_Container.BusinessItem.CreateItem("7a19803f-bc7b-49a8-8a5c-7c52177b358f"), FilterBrowser)
            FilterForm.m_Control = m_Control
            FilterForm.ShowDialog()
        Catch ex As Exception
            m_Portal.Trace.BW2Trace(ex, m_Control)
            If FilterForm IsNot Nothing Then
                FilterForm.Close()
                FilterForm = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Trims the statement, then applies the container's and the business item's replacements in
    ''' that order; if the second step fails the container's result is returned.
    ''' </summary>
    Private Function ReplaceSQL(ByVal SQL As String) As String
        SQL = OblaTec.BW2Browser.Forms.Control.TrimString(SQL)
        SQL = m_Container.ReplaceSQL(SQL)
        Try
            SQL = m_Container.BusinessItem.ReplaceSQL(SQL)
        Catch ex As Exception
        End Try
        Return SQL
    End Function

    ''' <summary>
    ''' Builds the condition for a property filter or a group of property values. The template comes
    ''' from the first key's m_Table row, or from the cached filter item when m_Table is empty;
    ''' [{PropertyName}] takes the first key's property name and [{Selected_Item_IDs}] the item IDs
    ''' of all keys, so GUIDs mapping to 12 and 15 give '12, 15'. An empty template yields an empty
    ''' string.
    ''' </summary>
    Private Function ReplacePropertySQL(ByVal Keys As String()) As String
        Dim PropertyExpression As String = ""
        Dim PropertyName As String = ""
        If Keys.GetUpperBound(0) >= 0 Then
            Dim Key As String = Keys(0).Trim
            PropertyName = GetKeyPropertyName(Key)
            If m_Table Is Nothing OrElse m_Table.RowCount <= 0 Then
                PropertyExpression = _
                    m_Portal.Cache.GetItemText(m_Portal.GetItemIDbyGUID(GetKeyFilterGUID(Keys(0).Trim)), "[{Filter_PropertyExpression}]")
            Else
                Dim RIndex As Integer = m_Table.GetRowIndex(Key, "Key")
                If RIndex >= 0 AndAlso RIndex < m_Table.RowCount Then
                    PropertyExpression = m_Table.GetValue(RIndex, "Filter_PropertyExpression")
                End If
            End If
        End If

        If PropertyExpression <> "" Then
            Dim SelectedIDs As String = ""
            For KIndex As Integer = 0 To Keys.GetUpperBound(0)
                If SelectedIDs <> "" Then SelectedIDs &= ", "
                SelectedIDs &= CStr(m_Portal.GetItemIDbyGUID(GetKeyGUID(Keys(KIndex).Trim)))
            Next
            PropertyExpression = Replace(PropertyExpression, "[{PropertyName}]", PropertyName, , , CompareMethod.Text)
            PropertyExpression = Replace(PropertyExpression, "[{Selected_Item_IDs}]", SelectedIDs, , , CompareMethod.Text)
        End If
        Return PropertyExpression
    End Function

    ''' <summary>
    ''' Maps the selected key parts to m_Table IDs, expanding value groups into one ID per value
    ''' key; these are generated row IDs, not item IDs. Any failure, such as m_Table being Nothing,
    ''' is traced and returns an empty array because IDs is only resized after the loop.
    ''' </summary>
    Friend Function GetSelectedFilterIDs() As Long()
        Dim IDs As Long()
        IDs = New Long() {}
        Try
            Dim ALIDs As ArrayList = New ArrayList
            If m_SelectedKey <> "" Then
                Dim Keys As String() = Split(m_SelectedKey, ";")
                For Index As Integer = 0 To Keys.GetUpperBound(0)
                    Dim Key As String = Keys(Index).Trim
                    If IsPropertyValue(Key) Then
                        Dim PValueKeys As String() = GetPropertyValueKeys(Key)
                        For PIndex As Integer = 0 To PValueKeys.GetUpperBound(0)
                            ALIDs.Add(CLng(m_Table.GetValue(m_Table.GetRowIndex(PValueKeys(PIndex), "Key"), "ID")))
                        Next
                    Else
                        ALIDs.Add(CLng(m_Table.GetValue(m_Table.GetRowIndex(Key, "Key"), "ID")))
                    End If
                Next
                ReDim IDs(ALIDs.Count - 1)
                ALIDs.CopyTo(IDs)
            End If
        Catch ex As Exception
            m_Portal.Trace.BW2Trace(ex, Me)
        End Try
        Return IDs
    End Function

    ''' <summary>
    ''' Full rebuild: reload the hierarchy, drop history entries that no longer resolve, then
    ''' refresh the control without reloading its data.
    ''' </summary>
    Friend Sub RefreshData()
        Try
            SetInternalTable()
            CleanUp()
            RefreshControl(False)
        Catch ex As Exception
            m_Portal.Trace.BW2Trace(ex, Me)
        End Try
    End Sub

    ''' <summary>
    ''' Used after a selection change so the control reloads its data with the new filter.
    ''' </summary>
    Friend Sub RefreshControlData()
        RefreshControl(True)
    End Sub

    ''' <summary>
    ''' Raises FilterSelectionChanged after the control refresh; if the refresh throws, the
    ''' exception is traced and the event is not raised.
    ''' </summary>
    Private Sub RefreshControl(ByVal RefreshData As Boolean)
        Try
            If TypeOf (m_Control) Is IFilterableControl Then CType(m_Control, IFilterableControl).RefreshControl(RefreshData)
            RaiseEvent FilterSelectionChanged(Me)
        Catch ex As Exception
            m_Portal.Trace.BW2Trace(ex, Me)
        End Try
    End Sub

    ''' <summary>
    ''' Caption fallback for a definition row: the medium text of the business object named by
    ''' Filter_Expand_BusinessObject_GUID when the expand type is 1.
    ''' </summary>
    Private Function GetExpandCaption(ByVal tb As Table, ByVal RowIndex As Integer) As String
        Dim ExpandType As ExpandType
        Dim Caption As String

        ExpandType = tb.GetValue(RowIndex, "Filter_Expand_Type")
        If ExpandType = 1 Then
            Dim BOGUID As String = tb.GetValue(RowIndex, "Filter_Expand_BusinessObject_GUID")
            If BOGUID <> "" Then
                Caption = m_Portal.Cache.GetItemTextMedium(m_Portal.GetItemIDbyGUID(BOGUID))
            End If
        End If
        Return Caption
    End Function

    ''' <summary>
    ''' Picture for a row that expands to a business object; a business-object group with that GUID
    ''' takes precedence over a business object.
    ''' </summary>
    Private Function GetExpandPictureKey(ByVal MatchingFilters As Table, ByVal RowIndex As Integer) As String

        Dim ExpandType As ExpandType
        Dim PictureKey As String

        ExpandType = MatchingFilters.GetValue(RowIndex, "Filter_Expand_Type")
        If ExpandType = 1 Then
            Dim BOGUID As String = MatchingFilters.GetValue(RowIndex, "Filter_Expand_BusinessObject_GUID")
            If m_Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(BOGUID) Then
                PictureKey = m_Portal.ConfigurationInfo.BusinessObjectGroupInfos.Item(BOGUID).PictureKey
            ElseIf m_Portal.ConfigurationInfo.BusinessObjectInfos.Exists(BOGUID) Then
                PictureKey = m_Portal.ConfigurationInfo.BusinessObjectInfos.Item(BOGUID).PictureKey
            End If
        End If
        Return PictureKey
    End Function

    ''' <summary>
    ''' Caption of a filter item from the cache, falling back to its business object's caption when
    ''' the item text is empty and the expand type is 1; used when m_Table has no rows.
    ''' </summary>
    Private Function GetCaptionIfEmpty(ByVal FilterGUID As String) As String
        Dim Caption As String
        Dim FilterID As Long = m_Portal.GetItemIDbyGUID(FilterGUID)

        Caption = m_Portal.Cache.GetItemTextMedium(FilterID)
        If Caption = "" Then
            Dim ExpandType As ExpandType
            ExpandType = CInt(m_Portal.Cache.GetItemTextFormatted(FilterID, "[{Filter_Expand_Type}]"))
            If ExpandType = 1 Then
                Dim BOGUID As String
                BOGUID = m_Portal.Cache.GetItemTextFormatted(FilterID, "[{Filter_Expand_BusinessObject_GUID}]")
                Caption = m_Portal.Cache.GetItemTextMedium(m_Portal.GetItemIDbyGUID(BOGUID))
            End If
        End If
        Return Caption
    End Function

    ''' <summary>
    ''' Captions each ';'-separated part of a selection key and joins them with ', '. Value groups
    ''' are split into runs of consecutive keys with the same filter GUID, each run giving 'Parents
    ''' - FilterCaption (v1, v2)' with values sorted. Captions come from m_Table when it has rows,
    ''' otherwise from the portal cache and translations.
    ''' </summary>
    Private Function GetCaption(ByVal Key As String) As String
        If Key = "" Then
            Return ""
        Else
            Dim Cap As String = ""
            Dim Keys As String() = Split(Key, ";")
            For KIndex As Integer = 0 To Keys.GetUpperBound(0)
                Key = Keys(KIndex).Trim
                If IsPropertyValue(Key) Then
                    Dim PValueKeys As String() = GetPropertyValueKeys(Key)
                    Dim PreviousFilterGUID As String = ""
                    Dim FilterGUID As String = ""
                    Dim PIndex As Integer = 0
                    ' For keys A1 and A2 of filter F and B1 of filter G, the first pass collects
                    ' A1 and A2, meets G at B1, stores G as previous and exits with PIndex 2; the
                    ' second pass starts at B1 and runs to the end, giving two runs.
                    While PIndex <= PValueKeys.GetUpperBound(0)
                        Dim Captions As ArrayList = New ArrayList
                        Dim PropertyFilterCaption As String = ""
                        Dim Parents As String = ""
                        Dim PK As Integer = PIndex
                        For PIndex = PK To PValueKeys.GetUpperBound(0)
                            Dim PValueKey As String = PValueKeys(PIndex)
                            ' Parents are taken from the first key of each run only.
                            If Parents = "" Then Parents = GetKeyParents(PValueKey)
                            FilterGUID = GetKeyFilterGUID(PValueKey)
                            If PreviousFilterGUID <> "" AndAlso PreviousFilterGUID <> FilterGUID Then
                                PreviousFilterGUID = FilterGUID
                                Exit For
                            Else
                                PreviousFilterGUID = FilterGUID
                                If PIndex = PValueKeys.GetUpperBound(0) Then PIndex += 1
                                If m_Table Is Nothing OrElse m_Table.RowCount <= 0 Then
                                    If PropertyFilterCaption = "" Then
                                        PropertyFilterCaption = GetCaptionIfEmpty(FilterGUID)
                                    End If
                                    Dim Cap1 As String = m_Portal.Cache.GetItemTextDropDown(m_Portal.GetItemIDbyGUID(GetKeyGUID(PValueKey)))
                                    ' Text up to and including a '#sort#' marker is dropped, so
                                    ' '01#sort#Red' becomes 'Red'.
                                    Dim lPos As Integer = Cap1.IndexOf("#sort#")
                                    If lPos >= 0 Then
                                        Cap1 = Cap1.Substring(lPos + 6)
                                    End If
                                    Captions.Add(Cap1)
                                Else
                                    Dim RowIndex As Integer = m_Table.GetRowIndex(PValueKey, "Key")
                                    If RowIndex >= 0 AndAlso RowIndex < m_Table.RowCount Then
                                        If PropertyFilterCaption = "" Then
                                            ' The run's filter caption is the caption of the value
                                            ' row's parent row, the header it was listed under.
                                            Dim ParentRIndex As Integer = m_Table.GetRowIndex(CLng(m_Table.GetValue(RowIndex, "Parent_ID")), "ID")
                                            PropertyFilterCaption = m_Table.GetValue(ParentRIndex, "Caption")
                                        End If
                                        Captions.Add(CStr(m_Table.GetValue(RowIndex, "Caption")))
                                    End If
                                End If
                            End If
                        Next
                        If Captions.Count > 1 Then Captions.Sort()
                        If Captions.Count > 0 Then
                            Dim AdditionalCap As String = ""
                            For CIndex As Integer = 0 To Captions.Count - 1
                                If AdditionalCap <> "" Then AdditionalCap &= ", "
                                AdditionalCap &= CStr(Captions(CIndex))
                            Next
                            If Cap <> "" Then Cap &= ", "
                            If Parents = "" Then
                                Cap &= PropertyFilterCaption & " (" & AdditionalCap & ")"
                            Else
                                Cap &= Parents & " - " & PropertyFilterCaption & " (" & AdditionalCap & ")"
                            End If
                        End If
                    End While
                Else
                    If m_Table Is Nothing OrElse m_Table.RowCount <= 0 Then
                        Dim Caption As String = ""
                        ' CaptionChoice.GUID has no case here and leaves Caption empty.
                        Select Case GetKeyCaptionChoice(Key)
                            Case CaptionChoice.Filter
                                Caption = GetCaptionIfEmpty(GetKeyFilterGUID(Key))
                            Case CaptionChoice.PropertyName
                                Caption = translationService.GetTranslationByKey(GetKeyPropertyName(Key))
                        End Select
                        If Cap <> "" Then Cap &= ", "
                        Dim Parents As String = GetKeyParents(Key)
                        If IsPropertyFilter(Key) AndAlso Parents <> "" Then
                            Cap &= Parents & " (" & Caption & ")"
                        Else
                            Cap &= Caption
                        End If
                    Else
                        Dim RowIndex As Integer = m_Table.GetRowIndex(Key, "Key")
                        If RowIndex >= 0 AndAlso RowIndex < m_Table.RowCount Then
                            Dim ParentID As Long = m_Table.GetValue(RowIndex, "Parent_ID")
                            If Cap <> "" Then Cap &= ", "
                            ' Type 3 is PropertyFilter; such rows below a group show as 'Parents
                            ' (Caption)', with the parents read from the key itself.
                            If m_Table.GetValue(RowIndex, "Type") = 3 AndAlso ParentID <> 0 Then
                                Cap &= GetKeyParents(Key) & " (" & m_Table.GetValue(RowIndex, "Caption") & ")"
                            Else
                                Cap &= CStr(m_Table.GetValue(RowIndex, "Caption"))
                            End If

                        End If
                    End If
                End If
            Next
            Return Cap
        End If
    End Function

    Friend ReadOnly Property Table As Table
        Get
            Return m_Table
        End Get
    End Property

    ''' <summary>
    ''' Adds a history entry or, when the key is already present, only updates its time. Once the
    ''' list holds more than ten entries it is sorted oldest first and the oldest removed before
    ''' adding, so at eleven entries one is dropped and the new one makes eleven again. With
    ''' AndRefresh the key also becomes the selection and the control reloads.
    ''' </summary>
    Friend Sub Add(ByVal Filter As FilterInfo, Optional ByVal AndRefresh As Boolean = True)
        If m_Filters.Count > 0 AndAlso Exists(Filter.Key) Then
            UpdateByKey(Filter.Key, Filter.DateTime)
        Else
            If m_Filters.Count > 10 Then
                m_Filters.Sort(New CompareByDate(False))
                m_Filters.RemoveAt(0)
            End If
            m_Filters.Add(Filter)
        End If
        If AndRefresh Then
            m_SelectedKey = Filter.Key
            RefreshControlData()
        End If
    End Sub

    ''' <summary>
    ''' FilterInfo is a structure, so the changed copy must be written back into the list to take
    ''' effect.
    ''' </summary>
    Private Sub UpdateByKey(ByVal Key As String, ByVal DateTime As DateTime)
        For Index As Integer = 0 To m_Filters.Count - 1
            Dim Filter As FilterInfo = CType(m_Filters.Item(Index), FilterInfo)
            If Filter.Key = Key Then
                Filter.DateTime = DateTime
                m_Filters.Item(Index) = Filter
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Joins the Hashtable values, each wrapped in Prefix and Postfix, so Prefix ';' gives ';A;B';
    ''' the order follows Hashtable enumeration, which is not defined.
    ''' </summary>
    Public Shared Function GetNamesAsString(ByVal Names As Hashtable, ByVal Prefix As String, ByVal Postfix As String) As String
        Dim NamesString As String = ""
        Dim KeyEnumerator As IEnumerator = Names.Keys.GetEnumerator
        While KeyEnumerator.MoveNext
            NamesString &= Prefix & CStr(Names.Item(KeyEnumerator.Current)) & Postfix
        End While
        Return NamesString
    End Function

    ''' <summary>
    ''' Derives the column names an SQL statement selects, keyed and valued by name. Aliases keep
    ''' the text after ' AS '; '*' adds every column of each configured table found by
    ''' GetTableNames, 'T.*' those of T, and a plain name is added when ConfigurationInfo(TName,
    ''' Part) holds for one of those tables. Column lists come from a 'WHERE 0=1' query, which
    ''' returns no rows.
    ''' </summary>
    Public Function GetPropertyNames(ByVal SQLStatement As String) As Hashtable
        Dim ReplacedSQL As String = ReplaceSQL(SQLStatement)
        Dim PNames As Hashtable = New Hashtable
        If ReplacedSQL = "" Then Return PNames
        Dim TNames As Hashtable = GetTableNames(SQLStatement)

        Dim BStart As Integer = 0
        Dim BEnd As Integer = 0
        Dim ColumnPart As String = TableUtilities.GetColumnPart(ReplacedSQL, BStart, BEnd)
        If ColumnPart = "" Then Return PNames

        Dim Parts As String() = Split(ColumnPart, ",")
        For PIndex As Integer = 0 To Parts.GetUpperBound(0)
            Dim Part As String = Parts(PIndex).Trim
            ' InStr is one-based and points at the space before AS, so Substring(index + 3) starts
            ' after ' AS ': for 'a AS b' InStr gives 2 and Substring(5) yields 'b'.
            Dim AsStartIndex As Integer = InStr(Part, " AS ", CompareMethod.Text)
            If AsStartIndex > 0 Then
                Part = Part.Substring(AsStartIndex + 3)
            End If
            If Part = "*" Then
                Dim TNameEnumerator As IEnumerator = TNames.Keys.GetEnumerator
                While TNameEnumerator.MoveNext
                    Dim TName As String = CStr(TNames.Item(TNameEnumerator.Current)).Trim
                    If m_Portal.ConfigurationInfo.TableExists(TName) Then
                        Dim fTable As Table = _
                            m_Portal.GetTable("SELECT * FROM " & TName & " WHERE 0=1")
                        For CIndex As Integer = 0 To fTable.Columns.Count - 1
                            Dim CName As String = fTable.Columns.Column(CIndex).Name
                            If Not PNames.ContainsKey(CName) Then
                                PNames.Add(CName, CName)
                            End If
                        Next
                    End If
                End While
            ElseIf InStr(Part, ".*", CompareMethod.Text) > 0 Then
                ' The table name is the text before '.*', so 'Orders.*' gives 'Orders', and it
                ' must also be among the statement's table names.
                Dim TName As String = Part.Substring(0, Part.IndexOf(".*"))
                If TNames.ContainsKey(TName) AndAlso m_Portal.ConfigurationInfo.TableExists(TName) Then
                    Dim fTable As Table = _
                        m_Portal.GetTable("SELECT * FROM " & TName & " WHERE 0=1")
                    For CIndex As Integer = 0 To fTable.Columns.Count - 1
                        Dim CName As String = fTable.Columns.Column(CIndex).Name
                        If Not PNames.ContainsKey(CName) Then
                            PNames.Add(CName, CName)
                        End If
                    Next
                End If
            Else
                If Part <> "" Then
                    Dim TNameEnumerator As IEnumerator = TNames.Keys.GetEnumerator
                    While TNameEnumerator.MoveNext
                        Dim TName As String = CStr(TNames.Item(TNameEnumerator.Current)).Trim
                        If m_Portal.ConfigurationInfo(TName, Part) AndAlso Not PNames.ContainsKey(Part) Then
                            PNames.Add(Part, Part)
                        End If
                    End While
                End If
            End If
        Next

        Return PNames
    End Function

    ''' <summary>
    ''' Property names supplied by the control itself; returns Nothing when the control is not
    ''' filterable or the call fails.
    ''' </summary>
    Private Function GetPropertyNames() As String
        Try
            If TypeOf (m_Control) Is IFilterableControl Then
                Return CType(m_Control, IFilterableControl).GetPropertyNames
            End If
        Catch ex As Exception
            m_Portal.Trace.BW2Trace(ex, Me)
        End Try
    End Function

    ''' <summary>
    ''' Keeps the tokens of the GetWherePartAndBeyond text, split on single spaces, that the
    ''' configuration knows as tables; a failing check skips only that token.
    ''' </summary>
    Private Function GetTableNames(ByVal SQLStatement As String) As Hashtable
        SQLStatement = ReplaceSQL(SQLStatement)

        Dim TNames As Hashtable = New Hashtable
        If SQLStatement = "" Then Return TNames

        Dim WherePart As String = TableUtilities.GetWherePartAndBeyond(SQLStatement)
        Dim Parts As String() = Split(WherePart, " ")
        For Index As Integer = 0 To Parts.GetUpperBound(0)
            Try
                If m_Portal.ConfigurationInfo.TableExists(Parts(Index).Trim) Then
                    Dim TName As String = Parts(Index).Trim
                    If Not TNames.ContainsKey(TName) Then
                        TNames.Add(TName, TName)
                    End If
                End If
            Catch ex As Exception

            End Try
        Next

        Return TNames
    End Function

    ''' <summary>
    ''' Adds one row to Table per search property name matched by a pattern of the filter.
    ''' SearchPropertyNames is wrapped in ';', so a plain pattern 'Name' becomes ';Name;' and
    ''' matches only that whole name, while '*Name' becomes 'Name;' and also matches 'CustomerName'.
    ''' Each added row copies the definition row and records the matched name in PropertyName.
    ''' </summary>
    Private Sub AddMatchingPropertyFilters(ByVal FilterTable As Table, ByVal RowIndex As Integer, ByVal Table As Table, ByVal SearchPropertyNames As String, ByVal CurrentFilterPropertyNames As String)
        Dim CParts As String() = Split(CurrentFilterPropertyNames, ";")
        If Not SearchPropertyNames.EndsWith(";") Then SearchPropertyNames &= ";"
        If Not SearchPropertyNames.StartsWith(";") Then SearchPropertyNames = ";" & SearchPropertyNames
        For CIndex As Integer = 0 To CParts.GetUpperBound(0)
            Dim lParts As String = CParts(CIndex).Trim
            Dim ExactMatch As Boolean = (lParts.StartsWith("*") = False)
            If lParts <> "" Then
                lParts = Replace(lParts, "*", "")
                lParts &= ";"
                If ExactMatch Then lParts = ";" & lParts
                ' Quick test against the whole list before each name is checked separately.
                If InStr(SearchPropertyNames, lParts, CompareMethod.Text) > 0 Then
                    Dim lSearchParts As String() = Split(SearchPropertyNames, ";")
                    For index As Integer = 0 To lSearchParts.GetUpperBound(0)
                        Dim Name As String = lSearchParts(index).Trim
                        If Name <> "" Then
                            Dim fName As String = Name & ";"
                            If ExactMatch Then fName = ";" & fName
                            If InStr(fName, lParts, CompareMethod.Text) > 0 Then
                                Table.Rows.Add(1)
                                For CID As Integer = 0 To FilterTable.Columns.Count - 1
                                    Table.SetValue(Table.RowCount - 1, FilterTable.Columns.Column(CID).Name, FilterTable.GetValue(RowIndex, CID))
                                Next
                                ' For '*' patterns on filters that resolve values or filters, the
                                ' caption becomes the translated property name.
                                If Not ExactMatch AndAlso FilterTable.GetValue(RowIndex, "Filter_Resolve_Type") <> 0 Then
                                    Table.SetValue(Table.RowCount - 1, "Caption", translationService.GetTranslationByKey(Name))
                                End If
                                Table.SetValue(Table.RowCount - 1, "PropertyName", Name)
                                Table.SetValue(Table.RowCount - 1, "ExactMatch", True)
                            End If
                        End If
                    Next
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the definitions that apply to the given table and property names, widened with
    ''' PropertyName and ExactMatch. A definition with table names matches when all of them appear
    ''' in TableNames; otherwise, or without table names, its property patterns are tried. Returns
    ''' Nothing for empty input, no definitions or any error, which is traced.
    ''' </summary>
    Private Function GetMatchingFilters(ByVal TableNames As String, ByVal PropertyNames As String) As Table
        TableNames = CStr(TableNames & "")
        PropertyNames = CStr(PropertyNames & "")
        If TableNames.Trim = "" AndAlso PropertyNames.Trim = "" Then Return Nothing
        TableNames &= ";"
        Try
            ' The definitions are loaded once and kept in the application's global objects under
            ' 'tbw2Filters', so later calls from any instance reuse the same table and its
            ' filled-in captions.
            Dim Table As Table = CType(m_Portal.Application.GlobalObjects.GetValue("tbw2Filters"), Table)

            If Table Is Nothing Then
                Dim sql As String = "SELECT tbw2Filters.*, Translation_ID, Item_GUID AS GUID"
                sql &= " FROM tbw2Filters, tbw2Translations, tbw2Items"
                sql &= " WHERE Translation_ID = Filter_ID AND Item_ID = Filter_ID"
                ' Only filters of the current user or without a user are loaded.
                sql &= " AND (Filter_User_ID = " & m_Portal.User.ID.ToString & " OR Filter_User_ID is NULL)"

                Table = m_Portal.GetTable(sql)
                Table.Columns.AddRelated("Caption", "Translation_ID", "Medium", "Translation_ID", m_Portal)

                ' Rows without a translated caption take their business object's caption.
                For RowIndex As Integer = 0 To Table.RowCount - 1
                    If CStr(Table.GetValue(RowIndex, "Caption")) = "" Then
                        Table.SetValue(RowIndex, "Caption", GetExpandCaption(Table, RowIndex))
                    End If
                Next

                m_Portal.Application.GlobalObjects.SetValue("tbw2Filters", Table)
            End If
            If Table Is Nothing OrElse Table.RowCount <= 0 Then Return Nothing

            Dim MatchingFilters As Table = New Table
            MatchingFilters.Columns.Add("PropertyName", DataTypeEnum.tString)
            MatchingFilters.Columns.Add("ExactMatch", DataTypeEnum.tBoolean)
            For CIndex As Integer = 0 To Table.Columns.Count - 1
                MatchingFilters.Columns.Add(Table.Columns.Column(CIndex).Name, Table.Columns.Column(CIndex).DataType)
            Next
            For RowIndex As Integer = 0 To Table.RowCount - 1
                Dim FilterTables As String = CStr(Table.GetValue(RowIndex, "Filter_TableNames"))
                If FilterTables Is Nothing Then FilterTables = ""
                Dim FilterProperties As String = CStr(Table.GetValue(RowIndex, "Filter_PropertyNames"))
                If FilterProperties Is Nothing Then FilterProperties = ""
                Dim FilterGUID As String = CStr(Table.GetValue(RowIndex, "GUID"))
                If FilterGUID Is Nothing Then FilterGUID = ""
                Dim FilterCaption As String = CStr(Table.GetValue(RowIndex, "Caption"))
                If FilterCaption Is Nothing Then FilterCaption = ""
                Dim FilterID As Long = CLng(Table.GetValue(RowIndex, "Filter_ID"))
                If FilterTables.Trim = "" AndAlso FilterProperties.Trim = "" Then
                    ' A definition with neither tables nor properties aborts the whole lookup; the
                    ' catch below traces it and the method returns Nothing.
                    Throw New Exception("Filter '" & FilterCaption & " - " & FilterGUID & "' has no table names and no property names!")
                End If
                If FilterTables.Trim = "" Then
                    AddMatchingPropertyFilters(Table, RowIndex, MatchingFilters, PropertyNames, FilterProperties)
                Else
                    Dim fParts As String() = Split(FilterTables, ";")
                    Dim ReqTablesAvailable As Boolean = True
                    For index As Integer = 0 To fParts.GetUpperBound(0)
                        Dim TName As String = fParts(index).Trim
                        ' The ';' appended to TableNames lets each required name be tested as
                        ' 'Name;', ignoring case, so 'Orders' matches in 'Orders;Items;'.
                        If TName <> "" AndAlso InStr(TableNames, TName & ";", CompareMethod.Text) <= 0 Then
                            ReqTablesAvailable = False
                            Exit For
                        End If
                    Next
                    If ReqTablesAvailable Then
                        MatchingFilters.Rows.Add(1)
                        For CID As Integer = 0 To Table.Columns.Count - 1
                            MatchingFilters.SetValue(MatchingFilters.RowCount - 1, Table.Columns.Column(CID).Name, Table.GetValue(RowIndex, CID))
                        Next
                        ' Rows matched by table get empty property names, so SetInternalTable,
                        ' which only places rows with property names, skips them.
                        If FilterProperties.Trim <> "" Then MatchingFilters.SetValue(MatchingFilters.RowCount - 1, "Filter_PropertyNames", "")
                    Else
                        If FilterProperties.Trim <> "" Then
                            AddMatchingPropertyFilters(Table, RowIndex, MatchingFilters, PropertyNames, FilterProperties)
                        End If
                    End If
                End If
            Next
            Return MatchingFilters
        Catch ex As Exception
            m_Portal.Trace.BW2Trace(ex, Me)
        End Try
    End Function

    ''' <summary>
    ''' Finds or creates the grouping row captioned with the translation of Key, under ParentID and
    ''' of FilterType. An empty translation creates nothing and leaves ID 0, so the filter lands at
    ''' the root. Matching runs on a copy of m_Table so its filters leave m_Table untouched; a match
    ''' is reused, otherwise a row with a new generated ID is appended.
    ''' </summary>
    Private Function AddParentsInner(ByVal tb As Table, ByVal RIndex As Integer, ByVal Key As String, ByVal FilterType As Type, ByVal ParentID As Long, ByRef IDIndexPart As Integer) As HierarchyInfo
        Dim ParentCaption As String = translationService.GetTranslationByKey(Key)
        Dim value As New HierarchyInfo
        If ParentCaption <> "" Then
            value.Name = Key
            Dim ParentTable As New Table()
            ParentTable.SetStreamRowBytes(m_Table.GetStreamRowBytes())
            ParentTable.Filters.Add(ParentTable.Columns.Column("Caption").Index, FilterOperator.equal, ParentCaption)
            ParentTable.Filters.Add(ParentTable.Columns.Column("Parent_ID").Index, FilterOperator.equal, ParentID)
            ParentTable.Filters.Add(ParentTable.Columns.Column("Type").Index, FilterOperator.equal, FilterType)
            ParentTable.Filters.Filter()
            If ParentTable.RowCount > 0 Then
                ' With several matches the last one wins.
                For i As Integer = 0 To ParentTable.RowCount - 1
                    Dim ID As Long = CLng(ParentTable.GetValue(i, "ID"))
                    Dim Index As Integer = m_Table.GetRowIndex(ID, "ID")
                    value.ID = CLng(m_Table.GetValue(Index, "ID"))
                Next
            Else
                m_Table.Rows.Add(1)
                ' Generated IDs are Long.MinValue + (RowCount - 1) + IDIndexPart + 1: the first
                ' row gets MinValue + 1 and raises IDIndexPart to 1, a second row at RowCount 2
                ' gets MinValue + 3. Both terms only grow during a build, so IDs stay unique,
                ' negative and distinct from the root Parent_ID 0.
                value.ID = Long.MinValue + (m_Table.RowCount - 1) + IDIndexPart + 1

                IDIndexPart += 1
                m_Table.SetValue(m_Table.RowCount - 1, "ID", value.ID)
                m_Table.SetValue(m_Table.RowCount - 1, "Parent_ID", ParentID)
                InsertSettings(FilterType, tb, RIndex)
                m_Table.SetValue(m_Table.RowCount - 1, "Caption", ParentCaption)
            End If

        End If
        Return value
    End Function

    ''' <summary>
    ''' Returns the innermost group for a definition row: the Grouping1 row from
    ''' Filter_GroupCaptionKey and, when Filter_CaptionKey is set, a Grouping2 row below it that
    ''' carries the first group's key as Parent.
    ''' </summary>
    Private Function AddParents(ByVal tb As Table, ByVal RIndex As Integer, ByRef IDIndexPart As Integer) As HierarchyInfo
        Dim p1 As HierarchyInfo = AddParentsInner(tb, RIndex, tb.GetValue(RIndex, "Filter_GroupCaptionKey"), Type.Grouping1, 0, IDIndexPart)
        Dim value As HierarchyInfo
        Dim ParentKey2 As String = tb.GetValue(RIndex, "Filter_CaptionKey")
        ' IsNothing covers a null column value.
        If IsNothing(ParentKey2) OrElse ParentKey2 = "" Then
            value.ID = p1.ID
            value.Name = p1.Name
        Else
            value = AddParentsInner(tb, RIndex, ParentKey2, Type.Grouping2, p1.ID, IDIndexPart)
            value.Parent = p1.Name
        End If
        Return value
    End Function

    ''' <summary>
    ''' Rebuilds m_Table: for each matching definition with property names it creates group rows, a
    ''' filter or header row, and for resolving filters the nested values or filters. Duplicates and
    ''' empty headers are then removed, rows sorted by IsRowSelectable and Caption, and '#sort#'
    ''' prefixes stripped. When nothing matches, m_Table becomes Nothing and the key helpers fall
    ''' back to the portal cache; errors are traced.
    ''' </summary>
    Private Sub SetInternalTable()
        Try
            Dim Table As Table

            ' No table names are passed, so only definitions matched through property names take
            ' part.
            Table = GetMatchingFilters("", GetPropertyNames())

            If Table Is Nothing Then
                m_Table = Nothing
            Else
                Dim RIndex As Integer
                m_Table = New Table
                m_Table.Columns.Add("ID", DataTypeEnum.tLong)
                m_Table.Columns.Add("Parent_ID", DataTypeEnum.tLong)
                m_Table.Columns.Add("Type", DataTypeEnum.tInteger)
                m_Table.Columns.Add("IsRowSelectable", DataTypeEnum.tBoolean)
                m_Table.Columns.Add("Key", DataTypeEnum.tString)
                m_Table.Columns.Add("Parents", DataTypeEnum.tString)

                ' Copies the definition columns IsToAdd allows, so FillFromTable can fill them by
                ' name.
                For CIndex As Integer = 0 To Table.Columns.Count - 1
                    Dim col As Column = Table.Columns.Column(CIndex)
                    If IsToAdd(col.Name) Then
                        m_Table.Columns.Add(col.Name, col.DataType)
                    End If
                Next

                Dim IDIndexPart As Integer = 0
                For RowIndex As Integer = 0 To Table.RowCount - 1
                    Dim PropertyNames As String = Table.GetValue(RowIndex, "Filter_PropertyNames")
                    If PropertyNames <> "" Then
                        Dim ResolveType As ResolveType = Table.GetValue(RowIndex, "Filter_Resolve_Type")
                        Dim r1 As HierarchyInfo = AddParents(Table, RowIndex, IDIndexPart)

                        ' The translated group captions, 'Group - Subgroup' for two levels; the
                        ' text is stored in the row and becomes part of PropertyFilter and
                        ' PropertyValue keys.
                        Dim ParentsText As String = ""
                        If r1.Parent = "" Then
                            ParentsText = translationService.GetTranslationByKey(r1.Name)
                        Else
                            ParentsText = translationService.GetTranslationByKey(r1.Parent) & " - " & translationService.GetTranslationByKey(r1.Name)
                        End If


                        m_Table.Rows.Add(1)
                        Dim PItemID As Long = (Long.MinValue + (m_Table.RowCount - 1) + IDIndexPart + 1)
                        IDIndexPart += 1
                        m_Table.SetValue(m_Table.RowCount - 1, "ID", PItemID)
                        m_Table.SetValue(m_Table.RowCount - 1, "Parent_ID", r1.ID)
                        m_Table.SetValue(m_Table.RowCount - 1, "Parents", ParentsText)

                        ' Parents and the copied columns must be in place before InsertSettings,
                        ' which reads Parents and Filter_PictureName from the new row.
                        FillFromTable(Table, RowIndex)
                        If ResolveType = Filters.ResolveType.None Then
                            InsertSettings(Filters.Type.PropertyFilter, Table, RowIndex)
                        Else
                            InsertSettings(Filters.Type.PropertyHeader, Table, RowIndex)

                            Dim PropertyName As String = translationService.GetTranslationByKey(Table.GetValue(RowIndex, "PropertyName"))
                            ' When the translated property name contains 'CalendarFilter', the row
                            ' caption is used as header text instead.
                            If InStr(PropertyName, "CalendarFilter", CompareMethod.Text) > 0 Then
                                PropertyName = Table.GetValue(RowIndex, "Caption")
                            End If

                            Select Case ResolveType
                                Case Filters.ResolveType.Values
                                    ResolveProperties(Table, RowIndex, PItemID, IDIndexPart, ParentsText, False)
                                Case Filters.ResolveType.Filters
                                    ResolveFilters(Table.GetValue(RowIndex, "PropertyName"), PItemID, IDIndexPart, PropertyName)
                                Case Filters.ResolveType.All
                                    ' With All, a Values header is inserted only when
                                    ' ResolveFilters added rows, keeping values apart from the
                                    ' nested filters.
                                    Dim AddParent As Boolean = ResolveFilters(Table.GetValue(RowIndex, "PropertyName"), PItemID, IDIndexPart, PropertyName)
                                    ResolveProperties(Table, RowIndex, PItemID, IDIndexPart, ParentsText, AddParent)
                            End Select
                        End If
                    End If
                Next
                CleanTable()
                If m_Table.RowCount > 1 Then
                    ' Sorting happens before the '#sort#' prefixes are stripped, so those prefixes
                    ' decide the order among captions.
                    m_Table.SortIndexes.Add("IsRowSelectable", True, SortAsDataTypes.asNormal)
                    m_Table.SortIndexes.Add("Caption", False, SortAsDataTypes.asNormal)
                    m_Table.Sort()
                End If
                For RIndex = 0 To m_Table.RowCount - 1
                    Dim Cap As String = m_Table.GetValue(RIndex, "Caption")
                    Dim lPos As Integer = Cap.IndexOf("#sort#")
                    If lPos >= 0 Then
                        m_Table.SetValue(RIndex, "Caption", Cap.Substring(lPos + 6))
                    End If
                Next
            End If
        Catch ex As Exception
            m_Portal.Trace.BW2Trace(ex, Me)
        End Try
    End Sub

    ''' <summary>
    ''' Appends one selectable PropertyValue row per item ID under ParentID, captioned with the
    ''' item's drop-down text; its key carries the item GUID and Parents.
    ''' </summary>
    Private Sub AddPropertyValues(ByVal IDs As Long(), ByVal ParentID As Long, ByVal MatchingFilters As Table, ByVal RowIndex As Integer, ByRef IDPart As Integer, ByVal Parents As String)
        For IDIndex As Integer = 0 To IDs.GetUpperBound(0)
            m_Table.Rows.Add(1)
            Dim ID As Long = IDs(IDIndex)
            Dim PItemID As Long = Long.MinValue + (m_Table.RowCount - 1) + IDPart + 1
            IDPart += 1
            m_Table.SetValue(m_Table.RowCount - 1, "ID", PItemID)
            m_Table.SetValue(m_Table.RowCount - 1, "Parent_ID", ParentID)
            InsertValueSettings(ID, MatchingFilters, RowIndex, Parents)
            m_Table.SetValue(m_Table.RowCount - 1, "Caption", m_Portal.Cache.GetItemTextDropDown(ID))
            m_Table.SetValue(m_Table.RowCount - 1, "PropertyName", CStr(MatchingFilters.GetValue(RowIndex, "PropertyName")))
            m_Table.SetValue(m_Table.RowCount - 1, "Filter_PropertyExpression", CStr(MatchingFilters.GetValue(RowIndex, "Filter_PropertyExpression")))
        Next
    End Sub

    ''' <summary>
    ''' Lists the values of a definition row under ParentID. A business-object group gives its
    ''' comma-separated member IDs, a business object its cached IDs or the IDs of a browse
    ''' restricted by Filter_Expand_BusinessObject_Restriction, an SQL expansion the first column of
    ''' the query result, a date expansion nothing. With AddParent the values go under a new header
    ''' named after the business object or the translated 'Values'.
    ''' </summary>
    Private Sub ResolveProperties(ByVal MatchingFilters As Table, ByVal RowIndex As Integer, ByVal ParentID As Long, ByRef IDPart As Integer, ByVal Parents As String, Optional ByVal AddParent As Boolean = False)
        Dim ExpandType As ExpandType = CType(MatchingFilters.GetValue(RowIndex, "Filter_Expand_Type"), ExpandType)

        If AddParent Then
            m_Table.Rows.Add(1)
            Dim PItemID As Long = Long.MinValue + (m_Table.RowCount - 1) + IDPart + 1
            IDPart += 1
            m_Table.SetValue(m_Table.RowCount - 1, "ID", PItemID)
            m_Table.SetValue(m_Table.RowCount - 1, "Parent_ID", ParentID)
            ' Later rows hang under the new header instead of the original parent.
            ParentID = PItemID
            InsertSettings(Filters.Type.PropertyValueHeader, MatchingFilters, RowIndex)
            Dim Caption As String = ""
            If ExpandType = Filters.ExpandType.BusinessObject Then
                Dim GUID As String = MatchingFilters.GetValue(RowIndex, "Filter_Expand_BusinessObject_GUID")
                Caption = m_Portal.Cache.GetItemTextMedium(m_Portal.GetItemIDbyGUID(GUID))
            End If
            If Caption = "" Then Caption = translationService.GetTranslationByKey("Values")
            m_Table.SetValue(m_Table.RowCount - 1, "Caption", Caption)
        End If

        Select Case ExpandType
            Case Filters.ExpandType.BusinessObject
                Dim GUID As String = MatchingFilters.GetValue(RowIndex, "Filter_Expand_BusinessObject_GUID")
                If m_Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(GUID) Then
                    Dim MembersID As String = m_Portal.ConfigurationInfo.BusinessObjectGroupInfos.Item(GUID).MembersID
                    If MembersID = "" Then Exit Sub
                    Dim MemberParts As String() = Split(MembersID, ",")
                    Dim MemberIDs As Long() = New Long(MemberParts.GetUpperBound(0)) {}
                    For MIndex As Integer = 0 To MemberParts.GetUpperBound(0)
                        MemberIDs(MIndex) = CLng(MemberParts(MIndex))
                    Next
                    AddPropertyValues(MemberIDs, ParentID, MatchingFilters, RowIndex, IDPart, Parents)
                    Exit Sub
                End If

                Dim IDs As Long() = New Long() {}
                ' While the shared flag is set, cached IDs are used even when a restriction
                ' exists.
                If m_IgnoreBrowseIDs Then
                    IDs = m_Portal.Cache.GetCachedIDs(m_Portal.GetItemIDbyGUID(GUID))
                Else
                    Dim SQLStatement As String = MatchingFilters.GetValue(RowIndex, "Filter_Expand_BusinessObject_Restriction")
                    If SQLStatement = "" Then
                        IDs = m_Portal.Cache.GetCachedIDs(m_Portal.GetItemIDbyGUID(GUID))
                    Else
                        If IDs.GetUpperBound(0) <= 0 Then
                            Try
                                ' The flag is shared, so any ResolveProperties reached during the
                                ' browse uses cached IDs; Finally resets it even when the browse
                                ' throws.
                                m_IgnoreBrowseIDs = True
                                IDs = m_Container.BusinessItem.BrowseGetIDs(GUID, "", "", SQLStatement)
                            Finally
                                m_IgnoreBrowseIDs = False
                            End Try
                        End If
                    End If
                End If
                AddPropertyValues(IDs, ParentID, MatchingFilters, RowIndex, IDPart, Parents)
            Case Filters.ExpandType.SQL
                Dim SQL As String = MatchingFilters.GetValue(RowIndex, "Filter_Expand_SQL")
                Dim Values As Table = m_Portal.GetTable(SQL)
                ' An empty result gives a zero-length array, so no rows are added.
                Dim IDs As Long() = New Long(Values.RowCount - 1) {}
                For VRIndex As Integer = 0 To Values.RowCount - 1
                    IDs(VRIndex) = CLng(Values.GetValue(VRIndex, 0))
                Next
                AddPropertyValues(IDs, ParentID, MatchingFilters, RowIndex, IDPart, Parents)
            Case Filters.ExpandType.Date
        End Select
    End Sub

    ''' <summary>
    ''' Adds under ParentID each filter on the same property that resolves to None or Values, as a
    ''' filter row or a header with its values; filters resolving to Filters or All are skipped,
    ''' which keeps nesting one level deep. Returns whether any row was added.
    ''' </summary>
    Private Function ResolveFilters(ByVal PropertyName As String, ByVal ParentID As Long, ByRef IDPart As Integer, ByVal Parents As String) As Boolean
        Dim MatchingFilters As Table = GetMatchingFilters("", PropertyName)
        If MatchingFilters Is Nothing Then Return False
        Dim ParentAdded As Boolean = False
        For RIndex As Integer = 0 To MatchingFilters.RowCount - 1
            Dim ResolveType As ResolveType = MatchingFilters.GetValue(RIndex, "Filter_Resolve_Type")
            If ResolveType = Filters.ResolveType.None OrElse ResolveType = Filters.ResolveType.Values Then
                m_Table.Rows.Add(1)
                Dim PItemID As Long = (Long.MinValue + (m_Table.RowCount - 1) + IDPart + 1)
                IDPart += 1
                m_Table.SetValue(m_Table.RowCount - 1, "ID", PItemID)
                m_Table.SetValue(m_Table.RowCount - 1, "Parent_ID", ParentID)
                m_Table.SetValue(m_Table.RowCount - 1, "Parents", Parents)
                FillFromTable(MatchingFilters, RIndex)
                ParentAdded = True
                If ResolveType = Filters.ResolveType.None Then
                    InsertSettings(Filters.Type.PropertyFilter, MatchingFilters, RIndex)
                Else
                    InsertSettings(Filters.Type.PropertyHeader, MatchingFilters, RIndex)
                    ResolveProperties(MatchingFilters, RIndex, PItemID, IDPart, Parents)
                End If
            End If
        Next
        Return ParentAdded
    End Function

    ''' <summary>
    ''' Removes rows that repeat a property filter or header. Rows selected by the Type and
    ''' Parent_ID filters below are candidates, minus those whose parent is a Grouping2 row (type
    ''' 6). Despite its name, ToDeleteItems holds rows that stay: for a property filter, other rows
    ''' with the same property name and filter GUID go; otherwise other rows with the same key. Each
    ''' removed row takes its direct children with it.
    ''' </summary>
    Private Sub DeleteDuplicateFilters()
        Dim ToDeleteItems As Hashtable = New Hashtable
        ' First cleanup Property addings
        m_Table.Filters.Add(m_Table.Columns.Column("Type").Index, FilterOperator.equal, 3)
        m_Table.Filters.Add(m_Table.Columns.Column("Parent_ID").Index, FilterOperator.equal, CLng(0), True)
        m_Table.Filters.Filter()
        For Index As Integer = 0 To m_Table.RowCount - 1
            ToDeleteItems.Add(CLng(m_Table.GetValue(Index, "ID")), CStr(m_Table.GetValue(Index, "Key")))
        Next

        ' Clearing and re-filtering restores the full row set, which the lookups below need.
        m_Table.Filters.Clear()
        m_Table.Filters.Filter()

        m_Table.Filters.Add(m_Table.Columns.Column("Type").Index, FilterOperator.equal, 2)
        m_Table.Filters.Add(m_Table.Columns.Column("Parent_ID").Index, FilterOperator.equal, CLng(0), True)
        m_Table.Filters.Filter()
        For Index As Integer = 0 To m_Table.RowCount - 1
            ToDeleteItems.Add(CLng(m_Table.GetValue(Index, "ID")), CStr(m_Table.GetValue(Index, "Key")))
        Next
        m_Table.Filters.Clear()
        m_Table.Filters.Filter()

        Dim DontRemoveItems As Hashtable = New Hashtable
        Dim keyEnumerator As IEnumerator = ToDeleteItems.Keys.GetEnumerator
        While keyEnumerator.MoveNext
            Dim ID As Long = CLng(keyEnumerator.Current)
            Dim ParentRowIndex As Integer = m_Table.GetRowIndex(ID, "ID")
            If ParentRowIndex >= 0 AndAlso ParentRowIndex < m_Table.RowCount Then
                ' The candidate's parent row is found through its Parent_ID.
                Dim FilterRowIndex As Integer = m_Table.GetRowIndex(CLng(m_Table.GetValue(ParentRowIndex, "Parent_ID")), "ID")
                If FilterRowIndex >= 0 AndAlso FilterRowIndex < m_Table.RowCount AndAlso _
                    CInt(m_Table.GetValue(FilterRowIndex, "Type")) = 6 Then

                    If Not DontRemoveItems.ContainsKey(ID) Then DontRemoveItems.Add(ID, ID)
                End If
            End If
        End While

        keyEnumerator = DontRemoveItems.Keys.GetEnumerator
        While keyEnumerator.MoveNext
            ' DontRemoveItems maps each ID to itself, so removing by its value drops that
            ' candidate.
            ToDeleteItems.Remove(DontRemoveItems.Item(keyEnumerator.Current))
        End While

        Dim ToRemoveRIndexes As ArrayList = New ArrayList
        ' Then search for duplicate filters
        keyEnumerator = ToDeleteItems.Keys.GetEnumerator
        While keyEnumerator.MoveNext
            Dim ID As Long = CLng(keyEnumerator.Current)
            Dim Key As String = CStr(ToDeleteItems.Item(keyEnumerator.Current))

            If IsPropertyFilter(Key) Then
                Dim PropertyName As String = GetKeyPropertyName(Key)
                Dim FilterGUID As String = GetKeyFilterGUID(Key)

                For RIndex As Integer = 0 To m_Table.RowCount - 1
                    Dim OKey As String = m_Table.GetValue(RIndex, "Key")
                    Dim OPropertyName As String = GetKeyPropertyName(OKey)
                    If PropertyName = OPropertyName Then
                        Dim OFilterGUID As String = GetKeyFilterGUID(OKey)
                        If FilterGUID = OFilterGUID Then
                            Dim OID As Long = CLng(m_Table.GetValue(RIndex, "ID"))
                            If OID <> ID AndAlso Not ToDeleteItems.ContainsKey(OID) Then
                                ToRemoveRIndexes.Add(OID)
                            End If
                        End If
                    End If
                Next
            Else
                ' Key equality is checked through a table filter, which is cleared again right
                ' after.
                m_Table.Filters.Add(m_Table.Columns.Column("Key").Index, FilterOperator.equal, Key)
                m_Table.Filters.Filter()
                If m_Table.RowCount > 1 Then
                    For RIndex As Integer = 0 To m_Table.RowCount - 1
                        Dim OID As Long = CLng(m_Table.GetValue(RIndex, "ID"))
                        If OID <> ID AndAlso Not ToDeleteItems.ContainsKey(OID) Then
                            ToRemoveRIndexes.Add(OID)
                        End If
                    Next
                End If
                m_Table.Filters.Clear()
                m_Table.Filters.Filter()
            End If

        End While

        For RIndex As Integer = 0 To ToRemoveRIndexes.Count - 1
            Dim ID As Long = CLng(ToRemoveRIndexes.Item(RIndex))

            Dim DeleteRIndex As Integer = m_Table.GetRowIndex(ID, "ID")
            m_Table.DeleteRow(DeleteRIndex)

            ' Children are looked up again after each deletion because row indexes shift.
            Dim ParentRIndex As Integer = m_Table.GetRowIndex(ID, "Parent_ID")
            While ParentRIndex >= 0 AndAlso ParentRIndex < m_Table.RowCount
                m_Table.DeleteRow(ParentRIndex)
                ParentRIndex = m_Table.GetRowIndex(ID, "Parent_ID")
            End While
        Next
    End Sub

    ''' <summary>
    ''' Deletes non-selectable rows left without data, scanning a copy of m_Table. A header is kept
    ''' when it has a selectable child, or when it is a grouping row with any child; otherwise its
    ''' non-selectable children are deleted from the copy one by one, and once none remain the
    ''' header is deleted from m_Table. A header with no children is always deleted.
    ''' </summary>
    Private Sub DeleteHeadersWithNoData()
        Dim Table As Table = New Table
        Table.SetStreamRowBytes(m_Table.GetStreamRowBytes())
        Dim NonSelectableIDs As Hashtable = New Hashtable

        Table.Filters.Add(Table.Columns.Column("IsRowSelectable").Index, FilterOperator.equal, False)
        Table.Filters.Filter()
        For RIndex As Integer = 0 To Table.RowCount - 1
            Dim ID As Long = Table.GetValue(RIndex, "ID")
            NonSelectableIDs.Add(ID, ID)
        Next
        Table.Filters.Clear()
        Table.Filters.Filter()

        Dim IDKeys As IEnumerator = NonSelectableIDs.Keys.GetEnumerator
        While IDKeys.MoveNext
            Dim ID As Long = IDKeys.Current
            Dim DataFound As Boolean = True
            Dim ParentRIndex As Integer = Table.GetRowIndex(ID, "Parent_ID")
            While ParentRIndex >= 0 AndAlso ParentRIndex < Table.RowCount
                If Table.GetValue(ParentRIndex, "IsRowSelectable") = True Then
                    DataFound = False
                    Exit While
                Else
                    Dim Type As Type = Table.GetValue(Table.GetRowIndex(ID, "ID"), "Type")
                    If Type = Filters.Type.Grouping1 OrElse Type = Filters.Type.Grouping2 Then
                        DataFound = False
                        Exit While
                    Else
                        Table.DeleteRow(ParentRIndex)
                        ParentRIndex = Table.GetRowIndex(ID, "Parent_ID")
                    End If
                End If
            End While
            If DataFound Then
                m_Table.DeleteRow(m_Table.GetRowIndex(ID, "ID"))
            End If
        End While
    End Sub

    ''' <summary>
    ''' Duplicates go first, so headers emptied by that step are removed as well.
    ''' </summary>
    Private Sub CleanTable()
        DeleteDuplicateFilters()
        DeleteHeadersWithNoData()
    End Sub

    ''' <summary>
    ''' Completes the row just appended to m_Table: Type, selectability, picture and key;
    ''' PropertyValue rows are left to InsertValueSettings. Keys look like
    ''' 'TableFilter_&lt;GUID&gt;',
    ''' 'PropertyFilter_(&lt;property&gt;)_&lt;GUID&gt;_(&lt;parents&gt;)_&lt;choice&gt;' and
    ''' 'PropertyHeader_(&lt;property&gt;)_&lt;GUID&gt;'; grouping and Values header rows get an
    ''' empty key.
    ''' </summary>
    Private Sub InsertSettings(ByVal Type As Type, ByVal Table As Table, ByVal RowIndex As Integer)
        If Type <> Filters.Type.PropertyValue Then
            Dim Key As String
            Dim PictureKey As String

            m_Table.SetValue(m_Table.RowCount - 1, "Type", CInt(Type))
            Select Case Type
                Case Filters.Type.TableFilter, Filters.Type.PropertyFilter
                    m_Table.SetValue(m_Table.RowCount - 1, "IsRowSelectable", True)
                Case Else
                    m_Table.SetValue(m_Table.RowCount - 1, "IsRowSelectable", False)
            End Select
            Select Case Type
                Case Filters.Type.PropertyValueHeader
                    m_Table.SetValue(m_Table.RowCount - 1, "Filter_PictureName", CStr(Table.GetValue(RowIndex, "Filter_PictureName")))
                Case Filters.Type.Grouping2, Filters.Type.Grouping1
                    m_Table.SetValue(m_Table.RowCount - 1, "Filter_PictureName", m_DefaultPictureKey)
                Case Else
                    ' Keeps a picture already copied from the definition; otherwise the expand
                    ' business object's picture, then the default.
                    PictureKey = m_Table.GetValue(m_Table.RowCount - 1, "Filter_PictureName")
                    If PictureKey = "" Then
                        PictureKey = GetExpandPictureKey(m_Table, m_Table.RowCount - 1)
                        If PictureKey = "" Then PictureKey = m_DefaultPictureKey
                        m_Table.SetValue(m_Table.RowCount - 1, "Filter_PictureName", PictureKey)
                        If Type = Filters.Type.PropertyHeader OrElse Type = Filters.Type.PropertyFilter Then
                            ' Written back to the source row so a later row built from the same
                            ' definition already has the picture.
                            Table.SetValue(RowIndex, "Filter_PictureName", PictureKey)
                        End If
                    End If
            End Select
            Key = ""
            Select Case Type
                Case Filters.Type.TableFilter
                    Key = "TableFilter_" & CStr(Table.GetValue(RowIndex, "GUID"))
                Case Filters.Type.PropertyFilter
                    Dim CChoice As CaptionChoice
                    CChoice = CaptionChoice.Filter
                    ' The choice is appended to the key and decides whether GetCaption shows the
                    ' filter caption or the translated property name.
                    If Not CBool(Table.GetValue(RowIndex, "ExactMatch")) AndAlso CInt(Table.GetValue(RowIndex, "Filter_Resolve_Type")) <> 0 Then
                        CChoice = CaptionChoice.PropertyName
                    End If
                    Key = "PropertyFilter_(" & CStr(Table.GetValue(RowIndex, "PropertyName")) & ")_" & _
                        CStr(Table.GetValue(RowIndex, "GUID")) & "_(" & CStr(m_Table.GetValue(m_Table.RowCount - 1, "Parents")) & ")_" & CInt(CChoice)
                Case Filters.Type.PropertyHeader
                    Key = "PropertyHeader_(" & CStr(Table.GetValue(RowIndex, "PropertyName")) & ")_" & _
                        CStr(Table.GetValue(RowIndex, "GUID"))
            End Select
            m_Table.SetValue(m_Table.RowCount - 1, "Key", Key)
        End If
    End Sub

    ''' <summary>
    ''' Completes a PropertyValue row: always selectable, picture from the item, the filter or its
    ''' business object, and key 'PropertyValue_(&lt;property&gt;)_&lt;filter GUID&gt;_&lt;item
    ''' GUID&gt;_(&lt;parents&gt;)', which GetKeyFilterGUID and GetKeyGUID take apart.
    ''' </summary>
    Private Sub InsertValueSettings(ByVal ID As Long, ByVal Table As Table, ByVal RowIndex As Integer, ByVal Parents As String)
        Dim PictureKey As String
        m_Table.SetValue(m_Table.RowCount - 1, "Type", CInt(Type.PropertyValue))
        m_Table.SetValue(m_Table.RowCount - 1, "IsRowSelectable", True)
        PictureKey = m_Portal.Cache.GetItemTextFormatted(ID, "PictureName")
        ' A cache text equal to the ID itself is treated like no picture.
        If PictureKey = "" OrElse PictureKey = CStr(ID) Then
            PictureKey = Table.GetValue(RowIndex, "Filter_PictureName")
        End If
        If PictureKey = "" Then PictureKey = GetExpandPictureKey(Table, RowIndex)

        m_Table.SetValue(m_Table.RowCount - 1, "Filter_PictureName", PictureKey)

        Dim Key As String
        Key = "PropertyValue_(" & CStr(Table.GetValue(RowIndex, "PropertyName")) & ")_" & _
            CStr(Table.GetValue(RowIndex, "GUID")) & "_" & m_Portal.GetItemGUIDbyID(ID) & _
             "_(" & Parents & ")"

        m_Table.SetValue(m_Table.RowCount - 1, "Key", Key)
    End Sub

    ''' <summary>
    ''' Definition columns kept out of m_Table; FillFromTable applies the same test.
    ''' </summary>
    Private Function IsToAdd(ByVal ColumnName As String) As Boolean
        Select Case ColumnName
            Case "Filter_ID", "Filter_BOID", "Filter_TableNames", "Filter_Expression", "GUID"
                Return False
            Case Else
                Return True
        End Select
    End Function

    Private Sub FillFromTable(ByVal Table As Table, ByVal RowIndex As Integer)
        For CIndex As Integer = 0 To Table.Columns.Count - 1
            Dim ColumnName As String = Table.Columns.Column(CIndex).Name
            ' The column must also exist in m_Table, because ResolveFilters fills rows from a
            ' separate GetMatchingFilters result.
            If IsToAdd(ColumnName) AndAlso m_Table.Columns(ColumnName) Then
                m_Table.SetValue(m_Table.RowCount - 1, ColumnName, Table.GetValue(RowIndex, CIndex))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Case-insensitive substring test, so the marker may appear anywhere in the key.
    ''' </summary>
    Private Function IsPropertyFilter(ByVal Key As String) As Boolean
        Return InStr(Key, "PropertyFilter_", CompareMethod.Text) > 0
    End Function

    ''' <summary>
    ''' True for a 'contains(' group or a key containing 'PropertyValue_'; otherwise the default
    ''' False.
    ''' </summary>
    Private Function IsPropertyValue(ByVal Key As String) As Boolean
        If InStr(Key, "contains(", CompareMethod.Text) > 0 Then
            Return True
        ElseIf InStr(Key, "PropertyValue_", CompareMethod.Text) > 0 Then
            Return True
        End If
    End Function

    ''' <summary>
    ''' Splits a value group into keys: a 'contains(' key loses its first nine and last characters,
    ''' so 'contains(a/b)' yields a and b; other keys are split on '/' directly, a single key giving
    ''' one element.
    ''' </summary>
    Private Function GetPropertyValueKeys(ByVal Key As String) As String()
        Dim keys As String()
        If InStr(Key, "contains(", CompareMethod.Text) > 0 Then
            keys = Split(Key.Substring(9, Key.Length - 10), "/")
        Else
            keys = Split(Key, "/")
        End If
        Return keys
    End Function

    ''' <summary>
    ''' Returns the text between the first '_(' and ')' after the first ')_': for
    ''' 'PropertyFilter_(Name)_G_(Group - Sub)_0' the rest is 'G_(Group - Sub)_0', giving 'Group -
    ''' Sub'. Keys lacking either marker give an empty string.
    ''' </summary>
    Private Function GetKeyParents(ByVal Key As String) As String
        Dim Index As Integer
        Index = Key.IndexOf(")_")
        If Index < 0 Then
            Return ""
        Else
            Key = Key.Substring(Index + 2)
            Index = Key.IndexOf("_(")
            If Index < 0 Then
                Return ""
            Else
                Return Key.Substring(Index + 2, Key.IndexOf(")") - (Index + 2))
            End If
        End If
    End Function

    ''' <summary>
    ''' Text between the first '_(' and the first ')_', so 'PropertyFilter_(Name)_G_(P)_0' gives
    ''' 'Name'; keys without '_(' give an empty string.
    ''' </summary>
    Private Function GetKeyPropertyName(ByVal Key As String) As String
        Dim Index As Integer
        Index = Key.IndexOf("_(")
        If Index < 0 Then
            Return ""
        Else
            Return Key.Substring(Index + 2, Key.IndexOf(")_") - (Index + 2))
        End If
    End Function

    ''' <summary>
    ''' Without ')_' everything after the first '_', so 'TableFilter_G' gives 'G'; otherwise the
    ''' segment after ')_' up to the next '_', so 'PropertyValue_(P)_F_I_(X)' gives 'F'. This holds
    ''' only for GUIDs without underscores.
    ''' </summary>
    Friend Shared Function GetKeyFilterGUID(ByVal Key As String) As String
        Dim Index As Integer
        Index = Key.IndexOf(")_")
        If Index < 0 Then
            Return Key.Substring(Key.IndexOf("_") + 1)
        Else
            Dim Part As String = Key.Substring(Index + 2)
            Dim EndIndex As Integer = Part.IndexOf("_")
            If EndIndex < 0 Then
                Return Part
            Else
                Return Part.Substring(0, EndIndex)
            End If
        End If
    End Function

    ''' <summary>
    ''' For a value key the item GUID follows the filter GUID: 'PropertyValue_(P)_F_I_(X)' becomes
    ''' 'F_I_(X)', then 'I_(X)', then 'I'. Other keys give their filter GUID.
    ''' </summary>
    Private Function GetKeyGUID(ByVal Key As String) As String
        If IsPropertyValue(Key) Then
            Dim Part As String = Key.Substring(Key.IndexOf(")_") + 2)
            Part = Part.Substring(Part.IndexOf("_") + 1)
            Dim EndIndex As Integer = Part.IndexOf("_(")
            If EndIndex >= 0 Then Part = Part.Substring(0, EndIndex)
            Return Part
        Else
            Return GetKeyFilterGUID(Key)
        End If
    End Function

    ''' <summary>
    ''' Property filter keys end with the CaptionChoice number after the last '_', converted
    ''' implicitly, so '..._1' gives PropertyName.
    ''' </summary>
    Private Function GetKeyCaptionChoice(ByVal Key As String) As CaptionChoice
        If IsPropertyValue(Key) Then
            Return CaptionChoice.GUID
        ElseIf IsPropertyFilter(Key) Then
            Return Key.Substring(Key.LastIndexOf("_") + 1)
        Else
            Return CaptionChoice.Filter
        End If
    End Function

    ''' <summary>
    ''' Checks the shape of each ';'-separated part: each value key needs ')_' followed by another
    ''' '_', and every other part must be a PropertyFilter key with '_(' after ')_'; any other part
    ''' makes the whole key invalid. Empty keys and keys without '_' pass unchecked.
    ''' </summary>
    Private Function IsKeyValid(ByVal Key As String) As Boolean
        If Key = "" OrElse InStr(Key, "_") <= 0 Then Return True
        Dim Parts As String() = Split(Key, ";")
        For Index As Integer = 0 To Parts.GetUpperBound(0)
            Dim lParts As String = Parts(Index).Trim
            If IsPropertyValue(lParts) Then
                Dim PValueKeys As String() = GetPropertyValueKeys(lParts)
                For PIndex As Integer = 0 To PValueKeys.GetUpperBound(0)
                    Dim PValueKey As String = PValueKeys(PIndex).Trim
                    Dim OK As Boolean = False
                    If IsPropertyValue(PValueKey) Then
                        Dim cIndex As Integer
                        cIndex = PValueKey.IndexOf(")_")
                        If cIndex > 0 Then
                            PValueKey = PValueKey.Substring(cIndex + 2)
                            cIndex = PValueKey.IndexOf("_")
                            If cIndex > 0 Then
                                PValueKey = PValueKey.Substring(cIndex + 1)
                                OK = True
                            End If
                        End If
                    End If
                    If Not OK Then Return False
                Next
            Else
                Dim OK As Boolean = False
                If IsPropertyFilter(lParts) Then
                    Dim cIndex As Integer
                    cIndex = lParts.IndexOf(")_")
                    If cIndex > 0 Then
                        lParts = lParts.Substring(cIndex + 2)
                        If lParts.IndexOf("_(") > 0 Then
                            OK = True
                        End If
                    End If
                End If
                If Not OK Then Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' A key already in the history counts as available; otherwise each part needs its row in
    ''' m_Table by Key or, when m_Table is empty, cached items for its filter GUID and, for value
    ''' keys, its item GUID. A failing GUID lookup counts as unavailable.
    ''' </summary>
    Private Function IsKeyAvailable(ByVal Key As String) As Boolean
        If Key = "" Then Return True
        If Exists(Key) Then Return True
        Dim Parts As String() = Split(Key, ";")
        For Index As Integer = 0 To Parts.GetUpperBound(0)
            Dim lParts As String = Parts(Index).Trim
            If IsPropertyValue(lParts) Then
                Dim PValueKeys As String() = GetPropertyValueKeys(lParts)
                For PIndex As Integer = 0 To PValueKeys.GetUpperBound(0)
                    Dim PValueKey As String = PValueKeys(PIndex).Trim
                    If m_Table Is Nothing OrElse m_Table.RowCount <= 0 Then
                        Dim ItemID As Long = 0
                        Try
                            ItemID = m_Portal.GetItemIDbyGUID(GetKeyFilterGUID(PValueKey))
                        Catch ex As Exception
                            Return False
                        End Try
                        If Not m_Portal.Cache.CacheExists(ItemID) Then Return False
                        Try
                            ItemID = m_Portal.GetItemIDbyGUID(GetKeyGUID(PValueKey))
                        Catch ex As Exception
                            Return False
                        End Try
                        If Not m_Portal.Cache.CacheExists(ItemID) Then Return False
                    Else
                        Dim RIndex As Integer = m_Table.GetRowIndex(PValueKey, "Key")
                        If RIndex < 0 OrElse RIndex >= m_Table.RowCount Then Return False
                    End If
                Next
            Else
                If m_Table Is Nothing OrElse m_Table.RowCount <= 0 Then
                    If Not m_Portal.Cache.CacheExists(m_Portal.GetItemIDbyGUID(GetKeyFilterGUID(lParts))) Then Return False
                Else
                    Dim RIndex As Integer = m_Table.GetRowIndex(lParts, "Key")
                    If RIndex < 0 OrElse RIndex >= m_Table.RowCount Then Return False
                End If
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Clears only the selection, not the history; the event fires before the control refresh, and
    ''' failures, including a control that is not filterable, are swallowed.
    ''' </summary>
    Public Sub ClearSelectedFilter()
        m_SelectedKey = ""
        Try
            RaiseEvent FilterSelectionChanged(Me)
            CType(m_Control, IFilterableControl).RefreshControl(False)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Despite the name this holds the full selection key. An empty, invalid or unavailable value
    ''' clears the selection. A key not yet in the history is added with the current time and
    ''' reloads the control, whose refresh already raises FilterSelectionChanged, so the event fires
    ''' twice; a key already in the history only raises it once, without refreshing.
    ''' </summary>
    Public Property SelectedFilterGUID As String
        Get
            Return m_SelectedKey
        End Get
        Set(ByVal value As String)
            If m_SelectedKey <> value Then
                If value <> "" AndAlso IsKeyValid(value) AndAlso _
                    IsKeyAvailable(value) Then

                    m_SelectedKey = value
                    If value <> "" AndAlso Not (Exists(value)) Then
                        Dim Info As New FilterInfo With {.Key = m_SelectedKey, .DateTime = DateTime.Now}
                        Add(Info, True)
                    End If
                Else
                    m_SelectedKey = ""
                End If
                RaiseEvent FilterSelectionChanged(Me)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the history entry at Index; an index out of range yields a default FilterInfo.
    ''' </summary>
    Friend Default ReadOnly Property Item(ByVal Index As Integer) As FilterInfo
        Get
            If Index >= 0 AndAlso Index < m_Filters.Count Then
                Return CType(m_Filters.Item(Index), FilterInfo)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Linear, case-sensitive search; falls through to the default False.
    ''' </summary>
    Private Function Exists(ByVal Key As String) As Boolean
        If Key = "" Then Return False
        For Index As Integer = 0 To m_Filters.Count - 1
            Dim Info As FilterInfo = CType(m_Filters.Item(Index), FilterInfo)
            If Info.Key = Key Then Return True
        Next
    End Function

    Friend ReadOnly Property Count As Integer
        Get
            Return m_Filters.Count
        End Get
    End Property

    ''' <summary>
    ''' Empties the history, then applies the default key through the setter; with the history
    ''' empty, a valid and available default is added and reloads the control.
    ''' </summary>
    Public Sub Reset()
        Clear()
        SelectedFilterGUID = m_DefaultSelectedKey
    End Sub

    ''' <summary>
    ''' Raises no event and refreshes nothing; callers do that.
    ''' </summary>
    Private Sub Clear()
        m_SelectedKey = ""
        m_Filters.Clear()
    End Sub

    ''' <summary>
    ''' Drops history entries whose keys no longer resolve and clears the selection once it is no
    ''' longer in the history. Removals are collected first so the list is not changed while
    ''' iterated, and Remove matches the structure by its field values.
    ''' </summary>
    Private Sub CleanUp()
        Dim ToDelete As ArrayList = New ArrayList
        Dim Filter As FilterInfo
        For Index As Integer = 0 To m_Filters.Count - 1
            Filter = CType(m_Filters.Item(Index), FilterInfo)
            If Not IsKeyAvailable(Filter.Key) Then
                ToDelete.Add(Filter)
            End If
        Next
        For Index As Integer = 0 To ToDelete.Count - 1
            m_Filters.Remove(CType(ToDelete.Item(Index), FilterInfo))
        Next
        If m_SelectedKey <> "" AndAlso Not (Exists(m_SelectedKey)) Then
            m_SelectedKey = ""
        End If
    End Sub

    ''' <summary>
    ''' Caption of the current selection, empty when nothing is selected.
    ''' </summary>
    Public Function GetSelectedCaption() As String
        Return GetCaption(m_SelectedKey)
    End Function

    ''' <summary>
    ''' Combines the condition of each selected part as '( A ) AND ( B )'. Property values and
    ''' property filters go through ReplacePropertySQL; other keys use Filter_Expression from
    ''' m_Table or, when it has no rows, from the cached filter item. Errors are traced and the
    ''' parts built so far are returned.
    ''' </summary>
    Public Function GetSelectedSQL() As String
        Dim SQL As String = ""
        If m_SelectedKey = "" Then Return SQL
        Try
            Dim Keys As String() = Split(m_SelectedKey, ";")
            For Index As Integer = 0 To Keys.GetUpperBound(0)
                Dim KeyPart As String = ""
                Dim Key As String = Keys(Index).Trim
                If IsPropertyValue(Key) Then
                    KeyPart = ReplacePropertySQL(GetPropertyValueKeys(Key))
                ElseIf IsPropertyFilter(Key) Then
                    Dim keys1(0) As String
                    keys1(0) = Key
                    KeyPart = ReplacePropertySQL(keys1)
                Else
                    ' Table is m_Table read through the property.
                    If Table Is Nothing OrElse Table.RowCount <= 0 Then
                        KeyPart = m_Portal.Cache.GetItemText(m_Portal.GetItemIDbyGUID(GetKeyFilterGUID(Key)), "[{Filter_Expression}]")
                    Else
                        Dim rIndex As Integer = m_Table.GetRowIndex(Key, "Key")
                        If rIndex >= 0 AndAlso rIndex < m_Table.RowCount Then
                            KeyPart = CStr(m_Table.GetValue(rIndex, "Filter_Expression"))
                        End If
                    End If
                End If
                If KeyPart <> "" Then
                    If SQL = "" Then SQL = "( " & KeyPart & " )" Else SQL &= " AND ( " & KeyPart & " )"
                End If
            Next
        Catch ex As Exception
            m_Portal.Trace.BW2Trace(ex, Me)
        End Try
        Return SQL
    End Function

End Class

End Namespace
