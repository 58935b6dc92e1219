' Reads and writes a TreeGrid's saved layout as a versioned binary stream, and gathers the
' layout's text, column names and filter settings into a search buffer. OnSetLayoutStream reads a
' leading Int32 version and passes it to SetOldLayoutStream, which reads the older fields and,
' through ReadFilterControls, rebuilds the filter controls. Back in OnSetLayoutStream, each field
' added by a later format is read only when the version is above its threshold. The loaded state
' is then adjusted: edit style, rules, prefix/postfix columns, filters, borders and toolbar items.
' GetOldLayoutStream writes the older fields in the exact order SetOldLayoutStream reads them for
' a version above 65. Because the stream has no field tags, any change to one side's order must be
' made on the other side too.
Imports System.Globalization

Imports OblaTec.BW2Browser.Controls.Grid

Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports Nortavex

Namespace Controls

    Partial Public Class TreeGrid
        Inherits OblaTec.BW2Browser.Forms.Control
        Implements IScrollable, IFilterable, IUpdatableGridInfo

#Region " CPI Search "

        ''' <summary>
        ''' Builds a search buffer from every place the layout names SQL text, columns, filter
        ''' formats or translations. The same three hashtables are passed to every column and header
        ''' helper call, so those helpers see the names recorded over the whole pass, not just
        ''' within one section.
        ''' </summary>
        Private Sub WriteSearchText()
            Dim Text As New System.Text.StringBuilder(500)

            ' Search in columns
            Dim UsedColumns As New Hashtable
            ' Search in filters
            Dim UsedFilterFormats As New Hashtable
            ' Translation and filter format names are tracked apart from column names, so the same
            ' string can be recorded once in each table.
            Dim UsedTranslations As New Hashtable

            ' TreeGrid properties
            WriteSearchTextToText(Text, m_SQL)
            ' Each SQL clause is added as free text; the column helpers below add single names
            ' instead.
            WriteSearchTextToText(Text, m_SQLWhere)
            WriteSearchTextToText(Text, m_SQLGroupBy)
            WriteSearchTextToText(Text, m_SQLOrderBy)
            WriteSearchTextToText(Text, m_SQLHaving)
            WriteSearchTextToText(Text, DefaultBusinessObjectGUID)

            ' TreeGrid columns
            WriteSearchTextToColumn(Text, m_IDColumn, UsedColumns)
            ' The key columns are listed one by one, and the optional ones may be empty strings
            ' depending on the layout.
            WriteSearchTextToColumn(Text, m_BOIDColumn, UsedColumns)
            WriteSearchTextToColumn(Text, m_SelectedItemIDColumn, UsedColumns)
            WriteSearchTextToColumn(Text, m_HierarchicalParentColumn, UsedColumns)
            WriteSearchTextToColumn(Text, m_HierarchicalLocalOrderColumn, UsedColumns)
            WriteSearchTextToColumn(Text, m_HierarchicalParentPathColumn, UsedColumns)
            WriteSearchTextToColumn(Text, m_HierarchicalRowSelectableColumn, UsedColumns)
            For Each column As String In m_ComputedColumns
                WriteSearchTextToColumn(Text, column, UsedColumns)
            Next

            ' TreeGrid headers
            WriteSearchTextToHeader(Text, m_HiddenHeaders, UsedColumns, UsedFilterFormats, UsedTranslations)
            WriteSearchTextToHeader(Text, m_PoolHeaders, UsedColumns, UsedFilterFormats, UsedTranslations)
            WriteSearchTextToHeader(Text, m_RowGCHeaders, UsedColumns, UsedFilterFormats, UsedTranslations)
            ' Only the header sets that match the style are searched, the same choice
            ' OnSetLayoutStream and GetOldLayoutStream make when they read and write headers.
            If (m_Style = TreeGrid.StyleTypes.OLAP) Then
                WriteSearchTextToHeader(Text, m_ColGCHeaders, UsedColumns, UsedFilterFormats, UsedTranslations)
                WriteSearchTextToHeader(Text, m_MeasuresHeaders, UsedColumns, UsedFilterFormats, UsedTranslations)
            Else
                WriteSearchTextToHeader(Text, m_ColumnHeaders, UsedColumns, UsedFilterFormats, UsedTranslations)
            End If

            'TreeGrid Rules
            For indexItem As Integer = 0 To m_Rules.Count - 1
                ' A rule adds its header's field name and the field name of its apply column, each
                ' only when that object is present.
                Dim rule As TGRules.TGRule = m_Rules.Item(indexItem)
                If rule.Header(True) IsNot Nothing Then WriteSearchTextToColumn(Text, rule.Header(True).FieldName, UsedColumns)
                If rule.ApplyColumn IsNot Nothing Then WriteSearchTextToColumn(Text, rule.ApplyColumn.FieldName, UsedColumns)
            Next

            ' TreeGrid Filter Controls
            For i As Integer = 0 To m_FilterControls.Count - 1
                ' Besides its column or property name, each filter control adds its translation
                ' and format to their own tables, and its browse GUID and statement as text.
                Dim Control As Grid.Filters.FilterControl = CType(m_FilterControls.Item(i), Grid.Filters.FilterControl)
                If Control.Header IsNot Nothing Then WriteSearchTextToColumn(Text, Control.Header.FieldName, UsedColumns)
                If Control.Prop IsNot Nothing Then WriteSearchTextToColumn(Text, Control.Prop.Name, UsedColumns)
                WriteSearchTextToColumn(Text, Control.Translation, UsedTranslations)
                WriteSearchTextToColumn(Text, Control.Format, UsedFilterFormats)
                WriteSearchTextToText(Text, Control.BrowseGUID)
                WriteSearchTextToText(Text, Control.Statement)
            Next

            ' TreeGrid List Filters
            For i As Integer = 0 To m_ListFilters.Count - 1
                ' List filters add only their statement text.
                Dim Filter As Grid.Filters.ListFilters.ListFilter = m_ListFilters.Item(i)
                WriteSearchTextToText(Text, Filter.Statement)
            Next

            ' TreeGrid Table Filters
            For i As Integer = 0 To m_FilterLayout.Count - 1
                ' Table filter items add only their field, as a column name.
                Dim Filter As Grid.Filters.TableFilters.TableFilterItem = m_FilterLayout.Item(i)
                WriteSearchTextToColumn(Text, Filter.Field, UsedColumns)
            Next

            ' TreeGrid Default Values
            For Each ObjectEntry As DictionaryEntry In m_DefaultValues.m_Objects
                ' Each business object's default values are handled on their own. UsedValues is
                ' created fresh for every object, so a field name used by two objects is collected
                ' for each of them.
                Dim DefaultValues As ObjectDefaultValues = CType(ObjectEntry.Value, ObjectDefaultValues)
                Dim UsedValues As New Hashtable
                ' m_Names is enumerated as dictionary entries, so its keys are unique and the
                ' UsedValues.Add call below cannot hit a duplicate key.
                For Each NameEntry As DictionaryEntry In DefaultValues.m_Names
                    Dim FieldName As String = CStr(NameEntry.Key)
                    If DefaultValues.m_Values.ContainsKey(FieldName) Then
                        Dim FieldValue As String = CStr(DefaultValues.m_Values(FieldName))
                        ' A name without a value, or with an empty value, adds nothing. VB string
                        ' comparison treats Nothing as empty, so a null value is skipped as well.
                        If FieldValue <> "" Then
                            UsedValues.Add(FieldName, FieldValue)
                        End If
                    End If
                Next
                ' Each kept default adds its field as a column name and its value as free text.
                For Each DefaultValue As DictionaryEntry In UsedValues
                    WriteSearchTextToColumn(Text, CStr(DefaultValue.Key), UsedColumns)
                    WriteSearchTextToText(Text, CStr(DefaultValue.Value))
                Next
            Next

            ' Excel Copy Export file name
            WriteSearchTextToText(Text, m_StreamPropertyDefinitionSource)
        End Sub

#End Region

        ''' <summary>
        ''' Applies a saved layout to the control. Fields are read strictly in stream order, and the
        ''' normalising steps run only after every field is read, so they see the final values.
        ''' </summary>
        Protected Overrides Sub OnSetLayoutStream(ByRef Reader As System.IO.BinaryReader)
            ' The flag is set before anything is read, so it stays set even if a later read throws
            ' partway through.
            m_IsLayoutSet = True

            ' Every "Version > N" test below reads a field that first appeared in format N+1. For
            ' example, a version 75 stream reads up to the 74 block and stops before the computed
            ' columns.
            Dim Version As Integer = Reader.ReadInt32
            Dim IndentCol As String = ""
            ' IndentCol is filled only by streams of versions 29 to 34. It is used after the
            ' headers and prefix/postfix columns are in place.
            SetOldLayoutStream(Reader, Version, IndentCol)

            ' Translation prefixes are read one string per header in each set's current order.
            ' They must follow SetOldLayoutStream, which read those headers, and each count must
            ' match what was written.
            If Version > 66 Then
                ReadTranslationPrefix(m_PoolHeaders, Reader)
                ReadTranslationPrefix(m_RowGCHeaders, Reader)
                If m_Style = TreeGrid.StyleTypes.OLAP Then
                    ReadTranslationPrefix(m_ColGCHeaders, Reader)
                    ReadTranslationPrefix(m_MeasuresHeaders, Reader)
                Else
                    ReadTranslationPrefix(m_ColumnHeaders, Reader)
                End If
            End If
            ' The remaining blocks each add one or a few values. A stream that ends at a given
            ' version simply leaves the later fields at their current values.
            If Version > 67 Then
                m_HierarchicalParentColumn = Reader.ReadString
            End If
            If Version > 68 Then
                m_MarkItemAsRead = Reader.ReadBoolean
            End If
            If Version > 69 Then
                m_SaveUserSettings = Reader.ReadBoolean
            End If
            If Version > 70 Then
                ' This boolean, like the others read into locals below, is taken off the stream so
                ' the next field lines up, and is not stored.
                Dim b As Boolean = Reader.ReadBoolean 'disable row server reload
            End If

            If Version > 71 Then
                m_HierarchicalLocalOrderColumn = Reader.ReadString
            End If
            If Version > 72 Then
                m_HierarchicalParentPathColumn = Reader.ReadString
            End If

            If Version > 73 Then
                ' The four OLAP colours are stored as Win32 colour integers and turned back into
                ' Color values through ColorTranslator.
                m_OLAPColsColorOuter = ColorTranslator.FromWin32(Reader.ReadInt32)
                m_OLAPColsColorInner = ColorTranslator.FromWin32(Reader.ReadInt32)
                m_OLAPRowsColorOuter = ColorTranslator.FromWin32(Reader.ReadInt32)
                m_OLAPRowsColorInner = ColorTranslator.FromWin32(Reader.ReadInt32)
                ' The mixing ratio is a single byte, so it ranges from 0 to 255.
                m_OLAPMixingRatio = Reader.ReadByte
            End If

            If Version > 74 Then
                m_AskForDeletion = Reader.ReadBoolean
                Dim useTableRowExist As Boolean = Reader.ReadBoolean
            End If

            If Version > 76 Then
                Dim computedNb As Integer = Reader.ReadInt32

                ' The list is cleared before the loop, so a second load replaces the computed
                ' columns instead of adding to them. A count of 0 leaves the list empty.
                m_ComputedColumns.Clear()
                For i As Integer = 1 To computedNb
                    m_ComputedColumns.Add(Reader.ReadString)
                Next
            End If
            If Version > 77 Then
                m_ShowItemLocked = Reader.ReadBoolean
            End If
            If Version > 78 Then
                Dim busItemGuid As String = Reader.ReadString
                Dim lockSelectedItem As Boolean = Reader.ReadBoolean
                Dim statusId As Integer = Reader.ReadInt32
                ' The layout's chosen new-item button also becomes the current selection, so
                ' runtime changes start from the designed value.
                m_LayoutSelectedNewButton = Reader.ReadString
                m_SelectedNewItemGUID = m_LayoutSelectedNewButton
            End If
            If Version > 79 Then
                m_HierarchicalRowSelectableColumn = Reader.ReadString
            End If
            If Version > 80 Then
                ' Hidden headers arrived in a later format than the other header sets. They are
                ' read here and get the same sort clearing the other sets get in
                ' SetOldLayoutStream when sorting is disabled.
                m_HiddenHeaders.ReadFromStream(Reader)
                If SortEnabled = False Then
                    ClearSortColumns(m_HiddenHeaders)
                End If
            End If
            If Version > 81 Then
                m_ClipMeasureToColumn = CBool(Reader.ReadByte)
            End If
            If Version > 82 Then
                m_UseParentReadOnlyStateByLayout = Reader.ReadBoolean
                ' The runtime "by code" flag starts as a copy of the layout's value.
                m_UseParentReadOnlyStateByCode = m_UseParentReadOnlyStateByLayout
            End If
            If Version > 83 Then
                m_FilterKey = Reader.ReadString
                m_AdvancedFilterKey = Reader.ReadString
            End If
            If Version > 85 Then
                m_DefaultFilterGUID = Reader.ReadString
            End If
            If Version > 86 Then
                m_RibbonMenuKeys = Reader.ReadString
            End If
            ' ERROR FIX: remove edit capabilities if there is no BO column defined.
            If m_BOIDColumn = "" AndAlso m_EditStyle <> TreeGrid.EditStyleTypes.noEdit Then
                ' This runs after every read, so it sees the final m_BOIDColumn. A stream of
                ' version 65 or lower never reads that field, so the check uses whatever value the
                ' field held beforehand.
                m_EditStyle = TreeGrid.EditStyleTypes.noEdit
            End If

            ' IMPROVED COMPATIBILITY: check if the column for client-side total was already added or not.
            AddApplyColumn()

            ' IMPROVED PERFORMANCES: sort TreeGrid rules with enable true first to test them faster at runtime.
            m_Rules.CleanUp()
            ' CleanUp runs before the sort, so the sort sees the rules that remain after cleanup.
            m_Rules.SortByIndex()

            ' END OF LAYOUT READ: add prefix/postfix column.
            AddPrefixIconColumn(m_HiddenHeaders)
            ' Prefix and postfix columns are added to the same header sets that were read, with
            ' the style choosing the column set or the OLAP sets. AttachFilters runs after this,
            ' so it sees those added columns too.
            AddPostfixColumn(m_HiddenHeaders)

            AddPrefixIconColumn(m_PoolHeaders)
            AddPostfixColumn(m_PoolHeaders)

            AddPrefixIconColumn(m_RowGCHeaders)
            AddPostfixColumn(m_RowGCHeaders)

            If m_Style = TreeGrid.StyleTypes.OLAP Then
                AddPrefixIconColumn(m_ColGCHeaders)
                AddPostfixColumn(m_ColGCHeaders)

                AddPrefixIconColumn(m_MeasuresHeaders)
                AddPostfixColumn(m_MeasuresHeaders)
            Else
                AddPrefixIconColumn(m_ColumnHeaders)
                AddPostfixColumn(m_ColumnHeaders)
            End If

            ' Attach filters and other column header behaviors.
            AttachFilters()

            ' Indent Col
            If IndentCol <> "" Then
                'Filter on indent values:
                For i As Integer = 0 To m_ColumnHeaders.Count - 1
                    ' Only the plain column headers are searched. Matching ignores case, and only
                    ' the first header that matches is marked as the indent column.
                    If String.Equals(m_ColumnHeaders(i).FieldName, IndentCol, StringComparison.InvariantCultureIgnoreCase) Then
                        m_ColumnHeaders(i).m_Indent = True
                        Exit For
                    End If
                Next
            End If

            SetTBDimensionProps()

            ' Add import at oCEMS/Item.aspx and make it working like at oFos/Item.aspx
            If Version < 58 AndAlso Container.BusinessItem.BusinessObject.GUID = "3204b182-2128-42c3-ad1a-41ec92521961" Then
                ' For streams older than 58 whose business object has this exact GUID, the export
                ' source is set to Item_ID and every "new" entry is dropped from both menus.
                m_StreamPropertyDefinitionSource = "Item_ID"
                If m_ContextMenu_AddedItems.Contains("new") Then
                    m_ContextMenu_AddedItems.Remove("new")
                End If
                If m_TB_AddedItems.Contains("new") Then
                    m_TB_AddedItems.Remove("new")
                End If
            End If

            ' Defined default grid format at setting layout (allows format tuning at run-time without messing with layout design).
            If m_DrawLinesHorizontal Then
                ' Horizontal lines set the lower and middle-vertical border sizes, and vertical
                ' lines set the right and middle-horizontal ones, to 1 or 0. Because this runs on
                ' every load, runtime changes to these default borders last only until the next
                ' layout load.
                m_Formatting.DefaultFormat.Cell.Border.LowerBorderSize = 1
                m_Formatting.DefaultFormat.Cell.Border.MiddleVerticalBorderSize = 1
            Else
                m_Formatting.DefaultFormat.Cell.Border.LowerBorderSize = 0
                m_Formatting.DefaultFormat.Cell.Border.MiddleVerticalBorderSize = 0
            End If
            If m_DrawLinesVertical Then
                m_Formatting.DefaultFormat.Cell.Border.RightBorderSize = 1
                m_Formatting.DefaultFormat.Cell.Border.MiddleHorizontalBorderSize = 1
            Else
                m_Formatting.DefaultFormat.Cell.Border.RightBorderSize = 0
                m_Formatting.DefaultFormat.Cell.Border.MiddleHorizontalBorderSize = 0
            End If

            'If TB search text was displayed, also display filter text box
            If Version <= 84 Then
                ' For streams up to version 84, a toolbar that had search text also gets the
                ' filter toolbar. Every such toolbar gets the "topenabled" entry whether or not it
                ' had search text.
                If m_TB_AddedItems.Contains("searchtext") AndAlso
                        Not m_TB_AddedItems.Contains("filtertoolbarenabled") Then
                    m_TB_AddedItems.Add("filtertoolbarenabled")
                End If
                If Not m_TB_AddedItems.Contains("topenabled") Then
                    m_TB_AddedItems.Add("topenabled")
                End If
            End If

            ' Tab indices are set before UpdateFilterControls refreshes the controls.
            SetFilterControlsTabIndices()

            ' The Count > 0 guard ensures the Integer.MaxValue seed is replaced by a real top
            ' before anything is subtracted.
            If Version < 76 AndAlso m_FilterControls.Count > 0 Then
                'There was a bug in an older import system that put all the filter controls in the same row
                'We'll fix this by moving the controls up by their smallest top position
                Dim resultNullMinTop As Integer = Integer.MaxValue

                ' The first pass finds the smallest top and the second pass subtracts it. For tops
                ' of 40, 60 and 40 the result is 0, 20 and 0, so the layout keeps its relative
                ' spacing but starts at zero.
                For i As Integer = 0 To m_FilterControls.Count - 1
                    Dim filterControl As Grid.Filters.FilterControl = CType(m_FilterControls(i), Grid.Filters.FilterControl)
                    resultNullMinTop = Math.Min(resultNullMinTop, filterControl.m_Top)
                Next

                For i As Integer = 0 To m_FilterControls.Count - 1
                    Dim filterControl As Grid.Filters.FilterControl = CType(m_FilterControls(i), Grid.Filters.FilterControl)
                    filterControl.m_Top -= resultNullMinTop
                Next
            End If

            ' The data provider is created last, keyed by the container's business object GUID and
            ' this control's Name.
            UpdateFilterControls()

            ' Create data provider for the control
            dataProvider = ContainerFactory.GetItem(Of IControlDataProviderFactory)(Nothing).GetControlTableDataProvider(Container.BusinessItem.BusinessObject.GUID, Me.Name)
        End Sub

        ''' <summary>
        ''' Needs h to already hold its headers, because the number of strings read is h.Count. A
        ''' mismatch with the writer shifts every later field.
        ''' </summary>
        Private Sub ReadTranslationPrefix(ByVal h As Grid.TGHeaders, ByVal br As System.IO.BinaryReader)
            For i As Integer = 0 To h.Count - 1
                h.Item(i).m_TranslationPrefix = br.ReadString
            Next
        End Sub

#Region " Synchronisation Server >>> Client "

        ''' <summary>
        ''' Replaces all filter controls with those in the stream. Each control gets a new
        ''' InputControl before ReadFromStream, and its PropertyChanged event is wired to
        ''' FilterControlPropertyChanged.
        ''' </summary>
        Private Sub ReadFilterControls(ByVal Reader As System.IO.BinaryReader, ByVal OldLayout As Boolean)
            m_FilterControls.Clear()

            ' The stored count has 1 subtracted so the loop can run from 0. A stored 3 gives
            ' indices 0 to 2, and a stored 0 gives -1, so the loop body never runs.
            Dim Count As Integer = Reader.ReadInt32 - 1
            For i As Integer = 0 To Count
                Dim FilterControl As Grid.Filters.FilterControl = New Grid.Filters.FilterControl(Me)
                FilterControl.Control = CType(m_App.Controls.CreateInstance("InputControl", Me), InputControl)
                FilterControl.ReadFromStream(Reader)
                AddHandler FilterControl.PropertyChanged, AddressOf FilterControlPropertyChanged
                ' Old-format controls rebuild their caption. Others take their visibility from
                ' m_ShowFilters, which must already be set when this runs.
                If OldLayout Then
                    FilterControl.SetCaption()
                Else
                    FilterControl.Control.Visible = m_ShowFilters
                End If
                m_FilterControls.Add(FilterControl)
            Next
        End Sub

#End Region

#Region " Synchronisation Client >>> Server "

        ''' <summary>
        ''' Writes the older part of the layout in the order SetOldLayoutStream reads it for a
        ''' version above 65. Empty strings and zero bytes hold the places of fields the reader
        ''' skips.
        ''' </summary>
        Private Sub GetOldLayoutStream(ByVal Writer As System.IO.BinaryWriter)
            Writer.Write(CInt(m_Style))
            Writer.Write(CInt(m_DrawingStyle))
            Writer.Write(CInt(m_BehaviourStyle))
            Writer.Write(CInt(m_CollapseStyle))
            ' If(x, "") turns a Nothing string into "" because BinaryWriter.Write(String) throws
            ' on null.
            Writer.Write(If(m_SQL, ""))
            Writer.Write(If(m_SQLWhere, ""))
            ' This empty string fills the slot the reader skips for versions above 24.
            Writer.Write("")
            ' CByte(True) gives 255 and CByte(False) gives 0. The reader's CBool treats any
            ' nonzero byte as True.
            Writer.Write(CByte(m_TB_Standard_Visible))
            ' This zero byte and the one written as unused below fill the two bytes the reader
            ' discards between the visibility flags.
            Writer.Write(CByte(False)) ' DPI doesn't need to save this info anymore
            Writer.Write(CByte(m_RowGCVisible))
            Writer.Write(CByte(m_HeadersVisible))
            Writer.Write(CByte(False)) ' unused
            Writer.Write(CByte(m_FilterControlsVisible))
            Writer.Write("")
            Writer.Write(CByte(m_DblClickEnabled))
            Writer.Write(CByte(m_DrawLinesVertical))
            Writer.Write(CByte(m_DrawLinesHorizontal))
            Writer.Write(CByte(m_IndentRows))
            Writer.Write(CByte(m_AutosizeColumns))
            Writer.Write(m_FixColumns)
            Writer.Write(CByte(IsSaveUserFilters))
            Writer.Write(DefaultBusinessObjectGUID)
            Writer.Write(If(m_IDColumn, ""))
            Writer.Write(If(m_SelectedItemIDColumn, ""))
            Writer.Write("")
            Writer.Write(CByte(m_DefaultAsRestriction))
            ' This Int32 zero fills the slot the reader skips for versions above 33. The empty
            ' string and zero byte after it fill the skipped fields that follow.
            Writer.Write(0) 'Decimal places
            Writer.Write("") 'Label Template
            Writer.Write(CByte(0)) 'unused
            Writer.Write(CByte(m_HierarchicalAllowSave))

            If m_FilterControls.Count <= 0 Then
                ' An Int32 zero here makes ReadFilterControls compute a count of -1, so it creates
                ' no controls.
                Writer.Write(0) 'does not have any filter control
            Else
                'Filters not related to columns
                Dim filterControlArray As New ArrayList
                ' Only filter controls without a header are written; controls bound to a column
                ' header are left out of this stream.
                For Each fc As Grid.Filters.FilterControl In m_FilterControls
                    If fc.Header Is Nothing Then
                        filterControlArray.Add(fc)
                    End If
                Next
                Writer.Write(filterControlArray.Count)
                If filterControlArray.Count > 0 Then
                    For Each fc As Grid.Filters.FilterControl In filterControlArray
                        fc.WriteToStream(Writer)
                    Next
                End If
                filterControlArray.Clear()
                filterControlArray = Nothing
            End If


            ' The order of list filters, table filters, header sets and default values must match
            ' the reads in SetOldLayoutStream.
            m_ListFilters.WriteToStream(Writer)

            m_FilterLayout.WriteToStream(Writer)

            ' The header sets are written by the same style test the reader uses, so m_Style must
            ' not change between writing a layout and reading it back.
            m_PoolHeaders.WriteToStream(Writer)
            m_RowGCHeaders.WriteToStream(Writer)
            If m_Style = TreeGrid.StyleTypes.OLAP Then
                m_ColGCHeaders.WriteToStream(Writer)
                m_MeasuresHeaders.WriteToStream(Writer)
            Else
                m_ColumnHeaders.WriteToStream(Writer)
            End If

            m_DefaultValues.WriteToStream(Writer)

            ' Each menu is written as an Int32 count followed by that many strings, the form
            ' SetOldLayoutStream expects for versions above 41.
            Writer.Write(m_TB_AddedItems.Count)
            For Each item As String In m_TB_AddedItems
                Writer.Write(item)
            Next

            Writer.Write(m_ContextMenu_AddedItems.Count)
            For Each item As String In m_ContextMenu_AddedItems
                Writer.Write(item)
            Next

            Writer.Write(If(m_SQLOrderBy, ""))

            Writer.Write(If(m_SQLGroupBy, ""))

            ' The edit style is written as a raw enum byte, which the reader accepts for versions
            ' above 62.
            Writer.Write(CByte(m_EditStyle))
            Writer.Write(CByte(MultiSelect))
            Writer.Write(CByte(IsSaveUserSelection))

            Writer.Write(If(m_SQLHaving, ""))

            Writer.Write(CByte(m_WaitForFilter))

            Writer.Write(If(m_StreamPropertyDefinitionSource, "")) 'Excel Copy Export file name

            ' These two zero bytes fill the slots the reader skips for versions above 52 and 53.
            Writer.Write(CByte(0))
            Writer.Write(CByte(0))

            ' An empty array writes a count of 0, and its upper bound of -1 means the loop writes
            ' no strings.
            Writer.Write(m_EventControlGUIDs.Length)
            For i As Integer = 0 To m_EventControlGUIDs.GetUpperBound(0)
                Writer.Write(m_EventControlGUIDs(i))
            Next

            ' These two bytes fill the slots the reader skips for versions above 61 and 64.
            Writer.Write(CByte(0))
            Writer.Write(CByte(255))

            ' BOIDColumn
            Writer.Write(If(m_BOIDColumn, ""))
        End Sub

#End Region

        ''' <summary>
        ''' Reads the fields of formats up to 66 into the control's state. IndentCol is passed ByRef
        ''' because only this method can find the indent column of an old stream.
        ''' </summary>
        Private Sub SetOldLayoutStream(ByVal Reader As System.IO.BinaryReader, ByVal Version As Integer, ByRef IndentCol As String)
            ' A stream older than version 20 goes to SetVeryOldLayoutStream. Any exception there
            ' is caught and reported, and loading continues. None of OnSetLayoutStream's later
            ' reads apply to such versions.
            If Version < 20 Then
                Try
                    m_AutosizeColumns = False
                    SetVeryOldLayoutStream(Reader, Version)
                Catch ex As Exception
                    ' Solution developers see the exception text; other users see the translated
                    ' "could not load layout" caption. In both cases the exception is logged.
                    If IsUserSolutionDeveloper Then
                        BalloonBox(ex.Message, m_txtTitleBW2Notification, "msgbox2", Nothing, Nothing)
                    Else
                        BalloonBox(GetCaptionByKey("BW2CouldNotLoadLayout"), m_txtTitleBW2Notification, "msgbox2", Nothing, Nothing)
                    End If
                    m_Portal.Trace.Log(ex, Me)
                End Try
            Else
                ' The style must be read first because it decides later which header sets are in
                ' the stream.
                m_Style = CType(Reader.ReadInt32, TreeGrid.StyleTypes)
                ' SetDrawingStyle runs before the stream's drawing style is read, so for version
                ' 37 and above the stored value overrides whatever it set.
                SetDrawingStyle()
                If Version > 36 Then
                    m_DrawingStyle = CType(Reader.ReadInt32, TreeGrid.DrawingStyleTypes)
                    m_BehaviourStyle = CType(Reader.ReadInt32, TreeGrid.BehaviourStyleTypes)
                    If Version > 37 Then
                        m_CollapseStyle = CType(Reader.ReadInt32, TreeGrid.CollapseStyleTypes)
                    End If
                End If
                If Version > 0 Then
                    m_SQL = Reader.ReadString
                    m_SQLWhere = Reader.ReadString
                    ' Only version 43 stored ORDER BY at this position. Versions 44 and above read
                    ' it after the menus, and earlier versions have no ORDER BY in the stream.
                    If Version = 43 Then
                        m_SQLOrderBy = Reader.ReadString
                    End If
                    If Version > 24 Then
                        Reader.ReadString()
                    End If
                    If Version > 19 Then
                        ' The stored visibility is copied into the show flag and applied to the
                        ' standard toolbar straight away.
                        m_TB_Standard_Visible = CBool(Reader.ReadByte)
                        m_TB_ShowStandard = m_TB_Standard_Visible
                        m_TB_Standard.Visible = m_TB_Standard_Visible
                        Reader.ReadByte()
                        m_RowGCVisible = CBool(Reader.ReadByte)
                        m_ShowRowGC = m_RowGCVisible
                        m_HeadersVisible = CBool(Reader.ReadByte)
                        m_ShowHeaders = m_HeadersVisible
                        Reader.ReadByte()
                        ' The slot after the filter visibility was a byte in versions 27 to 47 and
                        ' is a string from 48 on, which matches the empty string
                        ' GetOldLayoutStream writes.
                        FilterControlsVisible = CBool(Reader.ReadByte)
                        If Version > 26 AndAlso Version < 48 Then
                            Reader.ReadByte()
                        ElseIf Version > 47 Then
                            Reader.ReadString()
                        End If
                        If Version > 30 Then
                            m_DblClickEnabled = CBool(Reader.ReadByte)
                        End If
                        m_DrawLinesVertical = CBool(Reader.ReadByte)
                        m_DrawLinesHorizontal = CBool(Reader.ReadByte)
                        ' Row indenting is read from version 23. Autosizing is read from version
                        ' 40, is forced off for versions 23 to 39, and keeps its current value
                        ' below 23.
                        If Version > 22 Then
                            m_IndentRows = CBool(Reader.ReadByte)
                            If Version > 39 Then
                                m_AutosizeColumns = CBool(Reader.ReadByte)
                            Else
                                m_AutosizeColumns = False
                            End If
                        End If
                        m_FixColumns = Reader.ReadInt32
                        If Version > 23 Then
                            IsSaveUserFilters = CBool(Reader.ReadByte)
                        End If
                        ' The business object GUID goes through the DefaultBusinessObjectGUID
                        ' property, not a field.
                        Dim BusinessObjectGUID As String = Reader.ReadString
                        DefaultBusinessObjectGUID = BusinessObjectGUID
                        m_IDColumn = Reader.ReadString
                        If Version > 32 Then
                            m_SelectedItemIDColumn = Reader.ReadString
                        End If
                        ' Versions 28 to 34 had two skipped strings here, and versions 29 to 34
                        ' also stored the indent column name. From version 30 on, one more string
                        ' follows.
                        If Version > 27 Then
                            If Version < 35 Then
                                Reader.ReadString()
                                Reader.ReadString()
                                If Version > 28 Then
                                    IndentCol = Reader.ReadString
                                End If
                            End If
                            If Version > 29 Then
                                Reader.ReadString()
                            End If
                        End If
                        ' The next three reads skip values that are not kept: an Int32 from
                        ' version 34 and a string from version 22.
                        m_DefaultAsRestriction = CBool(Reader.ReadByte)
                        If Version > 33 Then
                            Reader.ReadInt32()
                        End If
                        If Version > 21 Then
                            Reader.ReadString()
                        End If
                        ' Versions 36 to 38 had two extra bytes before the byte skipped here, and
                        ' the hierarchical save flag follows.
                        If Version > 35 Then
                            If Version < 39 Then
                                Reader.ReadByte()
                                Reader.ReadByte()
                            End If
                            Reader.ReadByte()
                            m_HierarchicalAllowSave = CBool(Reader.ReadByte)
                        End If
                        If Version > 20 Then
                            ' False is passed, so the controls take their visibility from
                            ' m_ShowFilters instead of rebuilding captions.
                            ReadFilterControls(Reader, False)
                            If Version > 25 Then
                                m_ListFilters.ReadFromStream(Reader)
                            End If
                            If Version > 31 Then
                                m_FilterLayout.ReadFromStream(Reader)
                            End If
                            ' The header sets read here must match the style read at the start.
                            ' When sorting is disabled, the sort settings that were just read are
                            ' cleared from each set.
                            m_PoolHeaders.ReadFromStream(Reader)
                            m_RowGCHeaders.ReadFromStream(Reader)
                            If m_Style = TreeGrid.StyleTypes.OLAP Then
                                m_ColGCHeaders.ReadFromStream(Reader)
                                m_MeasuresHeaders.ReadFromStream(Reader)
                            Else
                                m_ColumnHeaders.ReadFromStream(Reader)
                            End If
                            If Not SortEnabled Then
                                ClearSortColumns(m_PoolHeaders)
                                ClearSortColumns(m_RowGCHeaders)
                                If m_Style = TreeGrid.StyleTypes.OLAP Then
                                    ClearSortColumns(m_ColGCHeaders)
                                    ClearSortColumns(m_MeasuresHeaders)
                                Else
                                    ClearSortColumns(m_ColumnHeaders)
                                End If
                            End If
                        End If
                    End If
                End If
                ' The filter control height is set after the controls and headers are read, so it
                ' sees both.
                SetFilterControlsHeight()
                If Version > 40 Then
                    m_DefaultValues.ReadFromStream(Reader)
                End If
                If Version > 41 Then
                    Dim HasIndent As Boolean = False
                    Dim HasOutdent As Boolean = False
                    ' Toolbar names are lowercased with the invariant culture and stored in a
                    ' case-insensitive set, so names that differ only in case collapse to one
                    ' entry.
                    Dim ToolbarItemCount As Integer = Reader.ReadInt32
                    m_TB_AddedItems = New HashSet(Of String)(StringComparer.InvariantCultureIgnoreCase)
                    For i As Integer = 1 To ToolbarItemCount
                        Dim ToolbarItem As String = Reader.ReadString.ToLower(CultureInfo.InvariantCulture)
                        If ToolbarItem = "indent" Then
                            HasIndent = True
                        End If
                        If ToolbarItem = "outdent" Then
                            HasOutdent = True
                        End If
                        m_TB_AddedItems.Add(ToolbarItem)
                    Next
                    ' Separate "indent" and "outdent" entries merge into "indent/outdent". For
                    ' example, {indent, outdent, new} becomes {new, indent/outdent}, while
                    ' "indent" alone stays as it is.
                    If Not m_TB_AddedItems.Contains("indent/outdent") Then
                        If HasIndent Then
                            If HasOutdent Then
                                m_TB_AddedItems.Remove("indent")
                                m_TB_AddedItems.Remove("outdent")
                                m_TB_AddedItems.Add("indent/outdent")
                            End If
                        End If
                    End If
                    ' Context menu names keep their case, but the set ignores case. Expand-all and
                    ' collapse-all are then added if they are missing.
                    Dim ContextItemCount As Integer = Reader.ReadInt32
                    m_ContextMenu_AddedItems = New HashSet(Of String)(StringComparer.InvariantCultureIgnoreCase)
                    For i As Integer = 1 To ContextItemCount
                        Dim ContextItem As String = Reader.ReadString
                        m_ContextMenu_AddedItems.Add(ContextItem)
                    Next
                    If Not m_ContextMenu_AddedItems.Contains("expandall") Then
                        m_ContextMenu_AddedItems.Add("expandall")
                    End If
                    If Not m_ContextMenu_AddedItems.Contains("collapseall") Then
                        m_ContextMenu_AddedItems.Add("collapseall")
                    End If
                Else
                    ' Streams older than version 42 carry no menu lists, so the menus come from
                    ' AddDefaultAddedItems.
                    AddDefaultAddedItems()
                End If
                If Version > 43 Then
                    m_SQLOrderBy = Reader.ReadString
                End If
                If Version > 44 Then
                    m_SQLGroupBy = Reader.ReadString
                End If
                If Version > 45 Then
                    If Version > 62 Then
                        m_EditStyle = CType(Reader.ReadByte, TreeGrid.EditStyleTypes)
                    ElseIf CBool(Reader.ReadByte) Then
                        m_EditStyle = TreeGrid.EditStyleTypes.ClickEdit
                    Else
                        m_EditStyle = TreeGrid.EditStyleTypes.noEdit
                    End If
                End If
                If Version > 46 Then
                    m_MultiSelect = CBool(Reader.ReadByte)
                End If
                If Version > 48 Then
                    IsSaveUserSelection = CBool(Reader.ReadByte)
                End If
                If Version > 49 Then
                    m_SQLHaving = Reader.ReadString
                End If
                If Version > 50 Then
                    m_WaitForFilter = CBool(Reader.ReadByte)
                End If
                If Version > 51 Then
                    m_StreamPropertyDefinitionSource = Reader.ReadString
                End If
                If Version > 52 Then
                    Reader.ReadByte()
                End If
                If Version > 53 Then
                    Reader.ReadByte()
                End If
                If Version > 56 Then
                    Dim GUIDCount As Integer = Reader.ReadInt32
                    ' A count of 0 gives ReDim an upper bound of -1, which leaves an empty array.
                    ReDim m_EventControlGUIDs(GUIDCount - 1)
                    For i As Integer = 0 To GUIDCount - 1
                        m_EventControlGUIDs(i) = Reader.ReadString
                    Next
                ElseIf Version > 54 Then
                    ' Versions 55 and 56 stored at most one GUID, where an empty string means
                    ' none. Versions up to 54 always end with an empty array.
                    Dim EventControlGUID As String = Reader.ReadString
                    If EventControlGUID <> "" Then
                        ReDim m_EventControlGUIDs(0)
                        m_EventControlGUIDs(0) = EventControlGUID
                    Else
                        m_EventControlGUIDs = New String() {}
                    End If
                Else
                    m_EventControlGUIDs = New String() {}
                End If
                ' These two bytes are read only to keep the stream aligned; GetOldLayoutStream
                ' writes 0 and 255 into them.
                If Version > 61 Then
                    Reader.ReadByte()
                End If
                If Version > 64 Then
                    Reader.ReadByte()
                End If
                If Version > 65 Then
                    ' The business object ID column is the last field of the old format.
                    ' OnSetLayoutStream's later blocks continue right after it.
                    m_BOIDColumn = Reader.ReadString
                End If
            End If
        End Sub

    End Class


End Namespace
