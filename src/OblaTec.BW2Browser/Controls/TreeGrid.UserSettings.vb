' Saves and restores the grid's layout and per-user settings, and exports its columns and default
' values as XML. RestoreLayout clears state, rebuilds the headers from the m_HolderLayoutHeaders
' snapshot, then calls LoadUserSettings. LoadUserSettings first snapshots the current defaults and
' headers, then applies values stored under keys made of GUID plus a suffix. SaveUserSettings
' writes the same keys back, but only after a completed load and never while a load is running.
' Each binary blob is read with BinaryReader in exactly the order its writer used, and version
' numbers decide which optional fields are present.
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Constants
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls.Grid.Filters
Imports OblaTec.BW2Browser.Controls.Grid

Imports System.ComponentModel
Imports OblaTec.BW2Browser.Controls.Grid.TGHeaders

Namespace Controls
Partial Public Class TreeGrid
    Inherits Forms.Control
Implements IScrollable
Implements IFilterable
Implements Infos.IUpdatableGridInfo

#Region "RestoreLayout"
    'on utilise ce drapeau afin de ne pas sauver les user settings au load dans le restorelayout

#Region "Very old stuff : before Buildwork 2"
    ''' <summary>
    ''' Reads a legacy binary layout in which the presence of each field depends on Version, so
    ''' every conditional read must stay in this order or all later fields shift.
    ''' </summary>
    Private Sub SetVeryOldLayoutStream(ByVal Reader As System.IO.BinaryReader, ByVal Version As Integer)
        ' The style is stored only above version 16; older streams default to Normal.
        If Version > 16 Then
            m_Style = CType(Reader.ReadInt32(), StyleTypes)
        Else
            m_Style = StyleTypes.Normal
        End If
        m_SQL = Reader.ReadString()
        m_SQLWhere = Reader.ReadString()
        ' Only version 12 streams carry these three extra strings; they are read and discarded to
        ' keep the stream aligned.
        If Version = 12 Then
            Reader.ReadString() ' m_OrderField
            Reader.ReadString() ' m_ExternalTable
            Reader.ReadString() ' m_ExternalKey
        End If
        ' The stored flag sets the visibility state, the "show" flag and the standard toolbar
        ' control together so all three agree.
        m_TB_Standard_Visible = Reader.ReadBoolean()
        m_TB_ShowStandard = m_TB_Standard_Visible
        m_TB_Standard.Visible = m_TB_Standard_Visible
        ' This boolean is consumed but not applied.
        Reader.ReadBoolean()
        m_RowGCVisible = Reader.ReadBoolean()
        m_ShowRowGC = m_RowGCVisible
        m_HeadersVisible = Reader.ReadBoolean()
        m_ShowHeaders = m_HeadersVisible
        If Version > 7 Then
            Reader.ReadBoolean()
        End If
        If Version > 8 Then
            FilterControlsVisible = Reader.ReadBoolean()
        End If
        If Version > 15 Then
            m_DrawLinesVertical = Reader.ReadBoolean()
            m_DrawLinesHorizontal = Reader.ReadBoolean()
        End If

        m_FixColumns = Reader.ReadInt32()

        DefaultBusinessObjectGUID = Reader.ReadString()
        m_IDColumn = Reader.ReadString()
        ' A single byte encodes the flag; any nonzero value means True.
        m_DefaultAsRestriction = (Reader.ReadByte() <> 0)
        If Version > 10 Then
            Reader.ReadInt32()
        End If
        If Version > 9 Then
            ' Filter controls exist in the stream only from version 10, and they are read before
            ' the sizes below are recalculated.
            ReadFilterControls(Reader, True)
        End If
        ' Recomputed here because the filter visibility and toolbar flags read above can change
        ' these sizes.
        SetFilterControlsHeight()
        SetTBDimensionProps()
        ' modif OLAP Headers non persistés
        If Version > 17 Then
            ' Above version 17 the style decides which header blocks follow: Normal has column,
            ' row group and pool headers plus sort infos, and OLAP has only row group and pool
            ' headers. Any other style reads no headers.
            Select Case m_Style
                Case StyleTypes.Normal, StyleTypes.Normal
                    ReadVeryOldHeaders(m_ColumnHeaders, Reader)
                    ReadVeryOldHeaders(m_RowGCHeaders, Reader)
                    ReadVeryOldHeaders(m_PoolHeaders, Reader)
                    ReadVeryOldSortInfos(Reader)
                Case StyleTypes.OLAP
                    ReadVeryOldHeaders(m_RowGCHeaders, Reader)
                    ReadVeryOldHeaders(m_PoolHeaders, Reader)
            End Select
        Else
            ' Streams up to version 17 always have column and row group headers; pool headers
            ' start at version 14 and sort infos at version 15.
            ReadVeryOldHeaders(m_ColumnHeaders, Reader)
            ReadVeryOldHeaders(m_RowGCHeaders, Reader)
            If Version > 13 Then
                ReadVeryOldHeaders(m_PoolHeaders, Reader)
            End If
            If Version > 14 Then
                ReadVeryOldSortInfos(Reader)
            End If
        End If
        ' Relayouts and redraws at the current position and size so the restored flags and headers
        ' take effect.
        OnResize(Position, Size)
        InvalidateDisplay()
    End Sub

    ''' <summary>
    ''' Reads one legacy header block into Headers. Each block has its own version number, separate
    ''' from the layout version.
    ''' </summary>
    Private Sub ReadVeryOldHeaders(ByVal Headers As TGHeaders, ByVal Reader As IO.BinaryReader)
        Dim Version As Integer = Reader.ReadInt32()
        ' A block with version 15 holds nothing after its version, so no count is read.
        If Version = 15 Then Exit Sub
        Dim Count As Integer = Reader.ReadInt32()
        For h As Integer = 1 To Count
            ' The first string of each entry acts as a terminator: an empty value ends the loop
            ' even if Count has not been reached.
            If Reader.ReadString() = "" Then Exit For
            Reader.ReadString()
            Dim Header As New TGHeaders.TGHeader(Headers)
            Header.SetWidth(Reader.ReadInt32())
            Header.FieldName = Reader.ReadString()
            ' A boolean flags an optional format section: an unused boolean, alignment, picture
            ' behaviour, 100 discarded strings, the translation, and then one format string. That
            ' string is the value format when the translation is empty and the translate format
            ' otherwise.
            If Reader.ReadBoolean() Then
                Reader.ReadBoolean()
                Header.m_Alignment = CType(Reader.ReadInt32(), TextAlignment)
                Header.m_PictureBehaviour = CType(Reader.ReadInt32(), PictureBehaviour)
                For i As Integer = 0 To 99
                    Reader.ReadString()
                Next
                Header.Translation = Reader.ReadString()
                If Header.Translation = "" Then
                    Header.ValueFormat = Reader.ReadString()
                Else
                    Header.m_TranslateFormat = Reader.ReadString()
                End If
            End If
            ' A second boolean flags an optional caption section. Above block version 15 it is a
            ' list of tagged items: tag 1 strings are concatenated into the caption key, tag 3
            ' strings are discarded, and any other tag has no payload. The loop runs SubCount + 1
            ' times, so SubCount = 2 reads three tags.
            If Reader.ReadBoolean() Then
                If Version > 15 Then
                    Dim SubCount As Integer = Reader.ReadInt32()
                    Dim Acc As String = ""
                    For i As Integer = 0 To SubCount
                        Select Case Reader.ReadByte()
                            Case 1
                                Acc &= Reader.ReadString()
                            Case 3
                                Reader.ReadString() 'others replace local id which is now useless
                        End Select
                    Next
                    If Acc <> "" Then
                        Header.CaptionKey = Acc
                    End If
                Else
                    ' Older blocks store a single integer here instead, which is discarded.
                    Reader.ReadInt32()
                End If
            End If
            Header.ValueFormat = ""
            Header.m_TranslateFormat = ""
            ' Entries without a field name are dropped, so Headers can end up with fewer entries
            ' than Count.
            If Header.FieldName <> "" Then Headers.Add(Header)
        Next
    End Sub

    ''' <summary>
    ''' Reads legacy sort settings as a count followed by entries of field name, sort index and a
    ''' descending byte. It must run after the headers are loaded, because each entry is applied
    ''' through FindHeader.
    ''' </summary>
    Private Sub ReadVeryOldSortInfos(ByVal Reader As IO.BinaryReader)
        For h As Integer = 0 To Reader.ReadInt32() - 1
            Dim Field As String = Reader.ReadString()
            Dim Index As Integer = Reader.ReadInt32()
            Dim Desc As Boolean = (Reader.ReadByte() <> 0)
            Dim CurrentHeader As TGHeader = FindHeader(Field)
            ' Entries whose field has no matching header are still consumed from the stream but
            ' ignored.
            If CurrentHeader IsNot Nothing Then
                CurrentHeader.m_SortIndex = Index
                CurrentHeader.m_SortDesc = Desc
            End If
        Next
    End Sub

#End Region

    ''' <summary>
    ''' Writes a single Columns element holding every header collection, each tagged with its
    ''' HeaderSources value. Nothing is written when Context is Nothing.
    ''' </summary>
    Private Sub ExportColumns(ByVal tw As Xml.XmlTextWriter, ByVal Context As ExportContext)
        If Context Is Nothing Then Exit Sub
        tw.WriteStartElement("Columns")
        ExportColumn(tw, Context, m_ColumnHeaders, HeaderSources.Columns)
        ExportColumn(tw, Context, m_HiddenHeaders, HeaderSources.Hidden)
        ExportColumn(tw, Context, m_RowGCHeaders, HeaderSources.RowGC)
        ExportColumn(tw, Context, m_PoolHeaders, HeaderSources.Pool)
        ExportColumn(tw, Context, m_ColGCHeaders, HeaderSources.ColGC)
        ExportColumn(tw, Context, m_MeasuresHeaders, HeaderSources.Measures)
        tw.WriteEndElement()
    End Sub
    ''' <summary>
    ''' Writes one DefaultValue element for each property value of each business object stored in
    ''' DefaultValues.m_Objects. The outer hashtable is keyed by object GUID.
    ''' </summary>
    Private Sub ExportDefaultValues(ByVal tw As Xml.XmlTextWriter, ByVal Context As ExportContext)
        If Context Is Nothing Then Exit Sub

        'Export DefaultValues
        tw.WriteStartElement("DefaultValues")
        Dim keyBOUnion As String = DefaultValues.DefaultValuesUnionKey
        Dim Objects As Hashtable = DefaultValues.m_Objects
        'DefaultValues
        If Objects IsNot Nothing Then
            For Each KeyLoop As Object In Objects.Keys
                Dim ObjectDV As Object = Objects(KeyLoop)
                If ObjectDV Is Nothing Then Continue For
                Dim VDV As Grid.ObjectDefaultValues = CType(ObjectDV, Grid.ObjectDefaultValues)
                For Each key As Object In VDV.m_Values.Keys
                    tw.WriteStartElement("DefaultValue")
                    Dim bokey As String = CType(KeyLoop, String)
                    ' Values stored under the union key are written without a ReferenceGuid
                    ' attribute, which sets them apart from values tied to one object.
                    If bokey <> keyBOUnion Then
                        tw.WriteAttributeString("ReferenceGuid", bokey)
                    End If
                    tw.WriteAttributeString("PropertyName", CType(key, String))
                    tw.WriteAttributeString("Value", CType(VDV.m_Values(key), String))
                    tw.WriteEndElement()
                Next
            Next
        End If
        ' The DefaultValues element is closed even when there are no objects, so an empty element
        ' is still written.
        tw.WriteEndElement()

    End Sub
    ''' <summary>
    ''' Rebuilds the whole layout from the stored baseline and the user settings. IgnoreRefresh
    ''' stays set for the whole rebuild and is cleared in Finally, and only after that is a single
    ''' InvalidateData issued.
    ''' </summary>
    Friend Sub RestoreLayout()
        Try
            IgnoreRefresh = True
            UserSettings.Reset()
            m_Rules.Clear()
            m_HeaderGUIDs = New Hashtable
            ' The headers are rebuilt from the baseline snapshot before the user settings load, so
            ' the stored user header settings are applied on top of that baseline.
            RestoreLayoutHeader()
            m_UserExpandeds.Clear()
            ResetCollapseExpand()

            Try
                ' LoadUserSettings rethrows its errors, so any failure there falls back to the
                ' defaults snapshot instead of leaving a half-applied state.
                LoadUserSettings()
            Catch ex As Exception
                'in case of error we load default
                LoadDefaults(m_HolderLayoutDefaults)
            End Try
            ' Overwrites the stored defaults with an empty array. LoadDefaults exits on a
            ' zero-length holder, so later loads leave the current defaults as they are.
            Dim HolderEmpty() As Byte = {}
            If UserSettings.KeyExists(GUID & "Defaults") Then
                UserSettings.SetValue(GUID & "Defaults", HolderEmpty)
            End If

            ' This replaces any GUID that LoadUserSelections read from the user settings with the
            ' layout's own selected new button.
            m_SelectedNewItemGUID = m_LayoutSelectedNewButton


            If MenuItem.KeyExists("NewItem") Then
                Dim NewItem As Tools.DropDownButtonMenuItem = TryCast(MenuItem("NewItem"), Tools.DropDownButtonMenuItem)
                ' When the stored GUID matches no drop-down item, the first item is selected and
                ' its key becomes the remembered GUID.
                If NewItem IsNot Nothing AndAlso NewItem.DropDownItems.GetUpperBound(0) >= 0 Then
                    Dim DropDownItem As Tools.MenuItem = NewItem.GetDropDownItem(m_SelectedNewItemGUID)
                    If DropDownItem Is Nothing Then
                        DropDownItem = NewItem.DropDownItems(0)
                        m_SelectedNewItemGUID = DropDownItem.m_Key
                    End If
                    NewItem.SelectedItem = DropDownItem
                    NewItem.ButtonItem = DropDownItem
                End If
            End If
            AttachFilters()
            AutosizeToDefaultWidth()
            m_Views.SelectedViewGUID = ""
            ' In chart mode the grid view item is disabled and the chart view item enabled, and
            ' the chart is rebuilt from scratch.
            If IsInChartMode() Then
                If MenuItem.KeyExists("GridView") Then
                    MenuItem("GridView").Enabled = False
                End If
                If MenuItem.KeyExists("ChartView") Then
                    MenuItem("ChartView").Enabled = True
                End If
                ChartDispose()
                ChartRefresh()
            Else
                ExternalSelectedControl = Nothing
            End If

            ConfigureToolbars()
            RaiseEvent RestoreLayoutComplete(Me)
        Finally
            IgnoreRefresh = False
        End Try
        InvalidateData()
    End Sub

    Public Overrides Function SupportsUserSettingVersions() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Serialises all six header collections into m_HolderLayoutHeaders in this order: pool, row
    ''' group, column group, measures, columns and hidden. RestoreLayoutHeader reads them back in
    ''' the same order.
    ''' </summary>
    Private Sub SaveLayoutHeader()
        Dim MS As New System.IO.MemoryStream
        Dim Writer As New IO.BinaryWriter(MS)
        Try
            m_PoolHeaders.WriteToStream(Writer)
            m_RowGCHeaders.WriteToStream(Writer)
            m_ColGCHeaders.WriteToStream(Writer)
            m_MeasuresHeaders.WriteToStream(Writer)
            m_ColumnHeaders.WriteToStream(Writer)
            m_HiddenHeaders.WriteToStream(Writer)

            m_HolderLayoutHeaders = MS.ToArray()
        Finally
            Writer.Close()
            MS.Close()
        End Try
    End Sub
    Private Sub RestoreLayoutHeader()
        ' For OLAP grids with a cube, the cube filter columns are disposed before the headers are
        ' replaced and initialised again afterwards.
        If m_Style = StyleTypes.OLAP AndAlso m_CubeBI IsNot Nothing Then
            Me.DisposeCubeFilterColumns()
        End If

        ' With no snapshot, or an empty one, the current headers are kept and only the extra
        ' columns below are added.
        If (m_HolderLayoutHeaders IsNot Nothing) AndAlso (m_HolderLayoutHeaders.Length > 0) Then
            Dim MS As New System.IO.MemoryStream(m_HolderLayoutHeaders)
            Dim Reader As New IO.BinaryReader(MS)
            Try
                m_PoolHeaders.ReadFromStream(Reader)
                m_RowGCHeaders.ReadFromStream(Reader)
                m_ColGCHeaders.ReadFromStream(Reader)
                m_MeasuresHeaders.ReadFromStream(Reader)
                m_ColumnHeaders.ReadFromStream(Reader)
                m_HiddenHeaders.ReadFromStream(Reader)
            Finally
                Reader.Close()
                MS.Close()
            End Try
        End If

        If m_Style = StyleTypes.OLAP AndAlso m_CubeBI IsNot Nothing Then
            Me.InitCubeFilterColumns()
        End If

        Me.AddPrefixIconColumn(Me.m_HiddenHeaders)
        Me.AddPostfixColumn(Me.m_HiddenHeaders)

        Me.AddPrefixIconColumn(Me.m_PoolHeaders)
        Me.AddPostfixColumn(Me.m_PoolHeaders)

        Me.AddPrefixIconColumn(Me.m_RowGCHeaders)
        Me.AddPostfixColumn(Me.m_RowGCHeaders)

        ' OLAP grids add the icon and postfix columns to the column group and measures headers;
        ' other styles add them to the column headers.
        If m_Style = StyleTypes.OLAP Then
            Me.AddPrefixIconColumn(Me.m_ColGCHeaders)
            Me.AddPostfixColumn(Me.m_ColGCHeaders)

            Me.AddPrefixIconColumn(Me.m_MeasuresHeaders)
            Me.AddPostfixColumn(Me.m_MeasuresHeaders)
        Else
            Me.AddPrefixIconColumn(Me.m_ColumnHeaders)
            Me.AddPostfixColumn(Me.m_ColumnHeaders)
        End If

        AddApplyColumn()

    End Sub
    ''' <summary>
    ''' Applies a defaults blob made by SaveDefaults. The reads must follow SaveDefaults field for
    ''' field, and a Nothing or empty holder changes nothing.
    ''' </summary>
    Private Sub LoadDefaults(ByVal Holder() As Byte)
        If Holder Is Nothing Then Exit Sub
        If Holder.Length = 0 Then Exit Sub

        Dim MS As New System.IO.MemoryStream(Holder)
        Dim Reader As New IO.BinaryReader(MS)
        BehaviourStyle = CType(Reader.ReadInt32(), BehaviourStyleTypes)
        ShowLines = Reader.ReadInt32()
        FilterControlsVisible = Reader.ReadBoolean()
        RowGCVisible = Reader.ReadBoolean()
        ' Placeholder fields are read only to stay aligned with SaveDefaults, which writes False
        ' for most of them.
        Reader.ReadBoolean() 'Do not set Keep_Sort_In_Memory
        HeadersVisible = Reader.ReadBoolean()
        IsSaveUserSelection = Reader.ReadBoolean()
        AutosizeColumns = Reader.ReadBoolean()
        FixColumns = Reader.ReadInt32()
        Reader.ReadBoolean() 'Do not set ShowTBRecordCount
        Reader.ReadBoolean() 'Do not set ExportToExcel
        Reader.ReadBoolean() 'Do not set CanAvgOfAvg
        Reader.ReadBoolean() 'Do not set WythAvg
        Reader.ReadBoolean() 'Do not set WYTHBMP
        Reader.Close()
        MS.Close()
    End Sub
    ''' <summary>
    ''' Produces the fourteen-field defaults blob that LoadDefaults reads. It is used both for the
    ''' in-memory fallback snapshot and for the per-user Defaults key.
    ''' </summary>
    Private Function SaveDefaults() As Byte()
        'stream used to store settings
        Dim MS As New System.IO.MemoryStream
        Dim Writer As New IO.BinaryWriter(MS)
        Writer.Write(CInt(BehaviourStyle))
        Writer.Write(ShowLines)
        Writer.Write(FilterControlsVisible)
        Writer.Write(RowGCVisible)
        Writer.Write(False) 'Do not set Keep_Sort_In_Memory
        Writer.Write(HeadersVisible)
        Writer.Write(IsSaveUserSelection)
        Writer.Write(AutosizeColumns)
        Writer.Write(FixColumns)
        Writer.Write(ShowTBRecordCount)
        Writer.Write(False) 'Do not set ExportToExcel
        Writer.Write(False) 'Do not set CanAvgOfAvg
        Writer.Write(False) 'Do not set WythAvg
        Writer.Write(False) 'Do not set WYTHBMP
        Dim Holder() As Byte = MS.ToArray()
        Writer.Close()
        MS.Close()
        Return Holder
    End Function
    Protected Overrides Sub OnSaveUserSettings()
        SaveUserSettings()
    End Sub
    Private Sub LoadUserSettings()
        Try
            ' While this flag is set, SaveUserSettings returns at once, so a save cannot overwrite
            ' stored values with a half-loaded state. Finally clears it even on failure.
            m_IgnoreSaveUsersettings = True
            ' Captures the defaults and headers as they are before any user value is applied.
            ' RestoreLayout uses these snapshots as its baseline and fallback.
            m_HolderLayoutDefaults = SaveDefaults()
            SaveLayoutHeader()
            ' When saving user settings is off, nothing is read, but the grid is still marked as
            ' loaded.
            If m_SaveUserSettings Then
                'saveuserfilter
                If UserSettings.KeyExists(GUID & "SaveUserFilter") Then
                    IsSaveUserFilters = UserSettings.GetBoolean(GUID & "SaveUserFilter")
                End If
                ' Filters are restored only when the stored or current SaveUserFilter flag is on.
                If (IsSaveUserFilters) Then
                    LoadUserFilters()
                End If
                If UserSettings.KeyExists(GUID & "CollapseStyle") Then
                    m_CollapseStyle = CType(UserSettings.GetInteger(GUID & "CollapseStyle"), CollapseStyleTypes)
                End If
                If m_CollapseStyle = CollapseStyleTypes.UserSetting Then
                    LoadUserExpanded(GUID & "_" & "Expanded")
                End If
                'saveuserfilter
                If UserSettings.KeyExists(GUID & "GridFilterToolbarVisible") AndAlso Me.ShowTBFilterToolbarEnabled Then
                    FilterToolbarVisible = UserSettings.GetBoolean(GUID & "GridFilterToolbarVisible")
                End If
                'restore user selections
                LoadUserSelections()
                LoadUserDefaults()
                ' Non-OLAP grids restore header settings, and OLAP grids restore their views and
                ' autosize columns instead.
                If m_Style <> StyleTypes.OLAP Then LoadUserHeaderSettings()
                If m_Style = StyleTypes.OLAP Then
                    m_Views.LoadUserSettings(UserSettings, GUID)
                    LoadUserOLAPAutosizeColumns()
                End If
            End If
            m_UserSettingsLoaded = True
        Catch ex As Exception
            m_Portal.Trace.Log(ex, Me)
            ' Logged and then rethrown so RestoreLayout can fall back to the defaults snapshot.
            Throw
        Finally
            'reset saveusersetting flag
            m_IgnoreSaveUsersettings = False
        End Try
    End Sub
    ''' <summary>
    ''' Writes the same keys that LoadUserSettings reads.
    ''' </summary>
    Private Sub SaveUserSettings()
        Try
            ' Saving is skipped during a load, when saving is disabled, and before the first
            ' successful load, so default values never overwrite stored ones.
            If m_IgnoreSaveUsersettings Then Exit Sub
            If Not m_SaveUserSettings Then Exit Sub
            If Not m_UserSettingsLoaded Then Exit Sub
            UserSettings.SetValue(GUID & "SaveUserFilter", IsSaveUserFilters)
            If IsSaveUserFilters Then SaveUserFilters()
            UserSettings.SetValue(GUID & "CollapseStyle", CInt(m_CollapseStyle))
            If m_CollapseStyle = CollapseStyleTypes.UserSetting Then
                SaveUserExpanded(GUID & "_" & "Expanded")
            End If
            UserSettings.SetValue(GUID & "GridFilterToolbarVisible", m_TB_FilterBar.Visible)
            SaveUserSelections()
            SaveUserDefaults()
            If m_Style <> StyleTypes.OLAP Then SaveUserHeaderSettings()
            If m_Style = StyleTypes.OLAP Then
                m_Views.SaveUserSettings(UserSettings, GUID)
                SaveUserOLAPFilterColumns()
                SaveUserOLAPAutosizeColumns()
            End If
        Catch ex As Exception
            ' On any failure the layout is rebuilt from the stored settings, and the error is then
            ' logged.
            RestoreLayout()
            m_Portal.Trace.Log(ex, Me)
        End Try
    End Sub
    Private Sub SaveUserSelections()
        If GUID = "" Then Exit Sub
        Dim LastSelectedItemID As Long = 0
        Dim MS As New System.IO.MemoryStream
        Dim Writer As New IO.BinaryWriter(MS)
        Try
            ' Version 2 layout: an Int32 version, an Int32 top count, a marker byte, then a string
            ' GUID. The marker is 255 followed by the Int64 selected ID, or 0 when no ID is
            ' stored.
            Writer.Write(2) 'Version

            'Save TopFilter selection "Top 50, Top 100, ..."
            Writer.Write(TopCount)
            If IsSaveUserSelection Then
                'seleted row item unique id 
                Dim SelectedItemColumnIndex As String = GetSelectedItemIDColumn()
                ' An ID is stored only when this option is on, the ID column exists and the
                ' current row index lies between 0 and RowCount - 1.
                If m_Table.Columns(SelectedItemColumnIndex) Then
                    If m_Table.CurrentRowIndex >= 0 AndAlso m_Table.CurrentRowIndex < m_Table.RowCount Then 'duplicated code 
                        LastSelectedItemID = CType(m_Table.GetValue(SelectedItemColumnIndex), Long)
                        ' A zero ID is treated as no selection and writes marker 0, so the reader
                        ' skips the Int64.
                        If LastSelectedItemID Then
                            Writer.Write(CByte(255))
                            Writer.Write(LastSelectedItemID)
                        Else
                            Writer.Write(CByte(0))
                        End If
                    Else
                        Writer.Write(CByte(0))
                    End If
                Else
                    Writer.Write(CByte(0))
                End If
            Else
                Writer.Write(CByte(0))
            End If

            Writer.Write(m_SelectedNewItemGUID)
            UserSettings.SetValue(GUID & "Settings", MS.ToArray())
        Catch ex As Exception
            TraceError(ex)
        Finally
            Writer.Close()
            MS.Close()
        End Try
        ' The ID and GUID are also stored under their own keys outside the Try, so they are
        ' written even if building the blob fails. LoadUserSelections gives these keys priority.
        UserSettings.SetValue(GUID & "_" & "SelectedID", LastSelectedItemID)
        UserSettings.SetValue(GUID & "_" & "SelectedNewButton", m_SelectedNewItemGUID)

    End Sub
    Private Sub LoadUserSelections()
        If GUID = "" Then Exit Sub
        If UserSettings.KeyExists(GUID & "Settings") Then
            Dim Stream As System.IO.MemoryStream = New System.IO.MemoryStream(UserSettings.GetBytes(GUID & "Settings"))
            Dim Reader As New IO.BinaryReader(Stream)
            Try
                Dim Version As Integer = Reader.ReadInt32() 'version
                ' Fields are read by version: version 0 or above has the top count, above 0 the
                ' marker and ID, above 1 the GUID. A version 1 blob therefore gives a top count
                ' and an ID but keeps the current GUID.
                If Version >= 0 Then
                    Dim nTopCount As Integer = Reader.ReadInt32()
                    ' A top filter that was already set is not replaced. The flag is cleared
                    ' afterwards, so it takes effect for only one load.
                    If Not m_TopFilterSet Then
                        SelectTopFilter(nTopCount)
                    End If
                    m_TopFilterSet = False
                End If
                'seleted row item unique id 
                m_LastSelectedItemID = 0
                ' Any nonzero marker byte means an Int64 ID follows.
                If Version > 0 AndAlso Reader.ReadByte() Then
                    m_LastSelectedItemID = Reader.ReadInt64()
                End If
                If Version > 1 Then
                    m_SelectedNewItemGUID = Reader.ReadString()
                End If
            Catch ex As Exception
                TraceError(ex)
            Finally
                Reader.Close()
                Stream.Close()
            End Try
        End If
        ' The separate keys, when present, override the values read from the blob.
        If UserSettings.KeyExists(GUID & "_SelectedID") Then
            m_LastSelectedItemID = UserSettings.GetLong(GUID & "_SelectedID")
        End If
        If UserSettings.KeyExists(GUID & "_SelectedNewButton") Then
            m_SelectedNewItemGUID = UserSettings.GetString(GUID & "_SelectedNewButton")
        End If
    End Sub
    Friend Sub SaveUserDefaults()
        If GUID = "" Then Exit Sub
        UserSettings.SetValue(GUID & "Defaults", SaveDefaults())
    End Sub
    Friend Sub LoadUserDefaults()
        If GUID = "" Then Exit Sub
        Dim DefaultSettingsKey As String = GUID & "Defaults"
        If UserSettings.KeyExists(DefaultSettingsKey) Then
            Dim Holder() As Byte = UserSettings.GetBytes(DefaultSettingsKey)
            LoadDefaults(Holder)
        End If
    End Sub
    ''' <summary>
    ''' Version 1 header blob: pool and row group settings, then column group and measures for OLAP
    ''' or column settings otherwise. LoadUserHeaderSettings reads the same sequence for the same
    ''' style.
    ''' </summary>
    Private Sub SaveUserHeaderSettings()
        If GUID = "" Then Exit Sub
        Try
            Dim MS As New System.IO.MemoryStream
            Dim Writer As New IO.BinaryWriter(MS)
            Writer.Write(1) ' version
            m_PoolHeaders.WriteUserSettings(Writer)
            m_RowGCHeaders.WriteUserSettings(Writer)
            If m_Style = StyleTypes.OLAP Then
                m_ColGCHeaders.WriteUserSettings(Writer)
                m_MeasuresHeaders.WriteUserSettings(Writer)
            Else
                m_ColumnHeaders.WriteUserSettings(Writer)
            End If
            UserSettings.SetValue(GUID & "HeaderSettings", MS.ToArray())
            Writer.Close()
            MS.Close()
        Catch ex As Exception
            TraceError(ex)
        End Try
    End Sub
    Private Sub LoadUserHeaderSettings()
        If GUID = "" Then Exit Sub
        Dim SettingsKey As String = GUID & "HeaderSettings"
        If UserSettings.KeyExists(SettingsKey) Then
            Dim MS As New System.IO.MemoryStream(UserSettings.GetBytes(SettingsKey))
            Dim Reader As New IO.BinaryReader(MS)
            Try
                ' The stored version is passed to every collection so each one can read the fields
                ' that version contains.
                Dim Version As Integer = Reader.ReadInt32()
                m_PoolHeaders.ReadUserSettings(Reader, Version)
                m_RowGCHeaders.ReadUserSettings(Reader, Version)
                If m_Style = StyleTypes.OLAP Then
                    m_ColGCHeaders.ReadUserSettings(Reader, Version)
                    m_MeasuresHeaders.ReadUserSettings(Reader, Version)
                Else
                    m_ColumnHeaders.ReadUserSettings(Reader, Version)
                End If
            Catch ex As Exception
                ' A read error is logged, and any collections already read keep the values they
                ' received.
                m_Portal.Trace.Log(ex, Me)
            End Try
            Reader.Close()
            MS.Close()
        End If
    End Sub
    'saveuserfilter
    Private Sub LoadUserFilters()
        If GUID = "" Then Exit Sub
        Dim Key As String = GUID & "Filters"
        ' The flag stays set while the stored values are pushed into the filter properties, and
        ' Finally clears it.
        m_FillFiltersControls = True
        Try
        If UserSettings.KeyExists(Key) Then
            Dim MS As New System.IO.MemoryStream(UserSettings.GetBytes(Key))
            Dim Reader As New IO.BinaryReader(MS)
            ' Each entry is a flag byte, optionally followed by a filter GUID matched against the
            ' filter controls' m_GUID, and then a value encoded by the property's data type.
            For h As Integer = 0 To Reader.ReadInt32() - 1
                Dim Prop As BusinessProperty = Nothing
                If Reader.ReadByte() Then
                    Dim Field As String = Reader.ReadString()
                    For Each Element As FilterControl In m_FilterControls
                        If Element.m_GUID = Field Then
                            Prop = Element.Prop
                            Exit For
                        End If
                    Next
                End If
                ' A value is read only when a filter control matched; its property then receives
                ' the decoded value or Nothing.
                If Prop IsNot Nothing Then
                    Dim Value As Object = Nothing
                    Select Case Prop.DataType
                        Case BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean
                            Value = (Reader.ReadByte() <> 0)
                        Case BusinessProperty.BusinessPropertyDataTypeEnum.tDate
                            ' Dates are stored as tick counts.
                            Value = New Date(Reader.ReadInt64())
                        Case BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal
                            'Valeur numérique bidon enregistrée en base autorisant Null
                            'qui à la relecture doit être considérée ou non.
                            Dim DecimalValue As Double = Reader.ReadDouble()
                            ' For properties that allow null, a stored zero stands for null:
                            ' AllowNull with 0 leaves Value as Nothing, while a non-nullable
                            ' property with 0 gets 0.
                            If (Not Prop.m_Info.m_AllowNull) OrElse (DecimalValue <> 0) Then Value = DecimalValue
                        Case BusinessProperty.BusinessPropertyDataTypeEnum.tString, BusinessProperty.BusinessPropertyDataTypeEnum.tGUID
                            Value = Reader.ReadString()
                        Case BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, BusinessProperty.BusinessPropertyDataTypeEnum.tID
                            'Valeur numérique bidon enregistrée en base autorisant Null
                            'qui à la relecture doit être considérée ou non.
                            Dim IntegerValue As Long = Reader.ReadInt64()
                            ' Same rule as for decimals: with AllowNull a stored 0 becomes
                            ' Nothing, and 42 stays 42.
                            If (Not Prop.m_Info.m_AllowNull) OrElse (IntegerValue <> 0) Then Value = IntegerValue
                    End Select
                    Prop.Value = Value
                End If
            Next
            Reader.Close()
            MS.Close()
        End If
        Finally
            m_FillFiltersControls = False
        End Try
    End Sub
#End Region

#Region "Definition"
#End Region

#Region "Headers"

#End Region

#Region "Rules"
#End Region

#Region "Filters"
#End Region

#Region "Toolbars"

#End Region

End Class
End Namespace
