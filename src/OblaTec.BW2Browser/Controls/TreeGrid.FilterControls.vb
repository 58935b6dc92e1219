Option Strict Off
Option Explicit On

Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Global.Controls
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Controls.Grid
Imports OblaTec.BW2Browser.Drivers
Imports OblaTec.BW2Browser.Types

Namespace Controls
    Partial Public Class TreeGrid
        Inherits Forms.Control
        Implements Forms.IScrollable, IFilterable, IUpdatableGridInfo

        'indicates whether refreshdata should be ignored or not
        'Variables FILTER ------------------------------------------------------------------------------------
        'current item which is being edited in the filters of a representation
        'Filtercontrols which are invisible on the filter window according to the current represenation
        'filtercontrols which are present in the pool column of the tablecontrol 
        'filtercontrols on a rowgroup in OLAP-style grid
        'filtercontrols on a colgroup in OLAP-style grid(Not used)
        'filtercontrols on a measures in OLAP-style grid
        'filtercontrols on a raw data column
        'collection of the filtercontrols inserted into the filterwindow
        'flag which signals if table has filtercontrols
        'currentcontent of studio locale filter
        'current representation active on trees' tables
        ' Filter linked to a formula filter in external
        'filtercontrol to set value of the format tab item to filtercontrol values according columnheader holding it
        'Variables ITEM --------------------------------------------------------------------------------------
        'indicates whether table is filled by a select from db or not
        'style of the treegrid instance
        'listfiltercontrols handles all user interaction and changes to the filtercontrols

#Region "FILTER"
        'summary
        '	applies the current filters on the table base on the 
        '	current content of the filtercontrols
#Region "Refresh Data"
        Private Sub ApplyTableFilters()
            Dim i As Integer
            Dim str As String

            ' The count is taken before Clear so that a refresh that removes the last filters
            ' still re-arranges and re-filters the table. Without it, rows hidden by the old
            ' filters would stay hidden when every filter is emptied.
            Dim iExistingNrFilters As Integer = m_Table.Filters.Count

            m_Table.Filters.Clear()

            If m_FilterControls.Count > 0 Then
                Dim curFilter As Grid.Filters.FilterControl
                For Each FilterControl As Object In m_FilterControls
                    curFilter = CType(FilterControl, Grid.Filters.FilterControl)
                    If curFilter.Type = Grid.Filters.FilterControl.FilterType.Field Then
                        If m_Table.Columns(curFilter.Field) OrElse String.Equals(curFilter.Field, "all columns", StringComparison.InvariantCultureIgnoreCase) Then
                            ' Normally the filter compares the entered text. For a Browse column
                            ' whose filter has a BrowseGUID, the property GUID is compared
                            ' instead.
                            If String.Equals(curFilter.Field, "all columns", StringComparison.InvariantCultureIgnoreCase) = True OrElse m_Table.Columns.Column(curFilter.Field).DataType <> DataTypeEnum.tLong OrElse curFilter.BrowseGUID = "" Then
                                str = CType(curFilter.Prop.Value, String)
                                If str <> "" AndAlso curFilter.BrowseGUID <> "" Then
                                    'This means that there is a Browse property in the list and that the user filtered on a value
                                    'The table layer will check on a local Description, but ONLY for properties, not for Measures
                                    If CType(curFilter.Prop.Value, Long) = 0 Then
                                        str = ""  'filtering on empty means no condition at all
                                    End If
                                End If
                            Else
                                str = curFilter.Prop.GetGUID 'If get browse or browse of multiobjects
                            End If
                            ' A boolean property with no value gives no condition, even if a text
                            ' was taken above.
                            If curFilter.Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean Then
                                If curFilter.Prop.Value Is Nothing Then
                                    str = ""
                                End If
                            End If

                            ' An empty value adds no filter for this control.
                            If str <> "" Then
                                Dim IsDate As Boolean
                                ' Filters without a header are treated as non-date.
                                IsDate = (curFilter.Header IsNot Nothing) AndAlso (curFilter.Header.m_DataType = DataTypeEnum.tDate)
                                If String.Equals(curFilter.Field, "all columns", StringComparison.InvariantCultureIgnoreCase) Then
                                    'This is the case of filter on all visible columns.
                                    m_Table.Filters.Add(-1, curFilter.Operator, str, curFilter.OperatorComplement, IsDate)
                                ElseIf curFilter.Translation <> "" OrElse curFilter.Format <> "" Then
                                    'For MultiObjectProperty fields, which do not have a column directly for them (for.ex. Regio.Description)
                                    For ColIdx As Integer = 0 To m_Table.Columns.Count - 1
                                        ' Only the first column whose translation and format both
                                        ' match gets the filter.
                                        If m_Table.Columns.Column(ColIdx).Translation = curFilter.Translation AndAlso m_Table.Columns.Column(ColIdx).TranslateFormat = curFilter.Format Then
                                            m_Table.Filters.Add(ColIdx, curFilter.Operator, str, curFilter.OperatorComplement, IsDate)
                                            Exit For
                                        End If
                                    Next
                                ElseIf curFilter.BrowseGUID = "" Then
                                    ' A result below zero means there is no translated column. The
                                    ' filter then falls back to the column's own index; otherwise
                                    ' it targets the translated column.
                                    Dim TranslatedFieldIdx As Integer = m_Table.Columns.Column(curFilter.Field).GetTranslated
                                    If TranslatedFieldIdx < 0 Then TranslatedFieldIdx = m_Table.Columns.Column(curFilter.Field).Index
                                    'use TranslatedFieldIdx instead of FieldIdx in the following call to m_Table.Filter.Add
                                    m_Table.Filters.Add(TranslatedFieldIdx, curFilter.Operator, str, curFilter.OperatorComplement, IsDate)
                                Else
                                    ' Browse filters with a GUID filter the raw column by its
                                    ' index.
                                    m_Table.Filters.Add(m_Table.Columns.Column(curFilter.Field).Index, curFilter.Operator _
                                    , str, curFilter.OperatorComplement, IsDate)
                                End If
                            End If
                        End If
                    End If
                    curFilter = Nothing
                Next
            End If
            ' Layout and external filters are applied on every refresh after the filter-control
            ' filters, because Clear removed them above.
            m_FilterLayout.SetInTable(m_Table, Me)
            m_FilterExternal.SetInTable(m_Table, Me) 'Filter applied on representation is treated first

            'If there is content in studiolocale filter,
            If m_FilterLocal <> "" AndAlso UseLocalFilter() Then
                Dim FilterWords As String()
                ' Splitting on single spaces turns repeated spaces into empty words, which the
                ' check below skips. Example: "ab  cd" gives "ab", "" and "cd", so two likemid
                ' filters on all columns (-1).
                FilterWords = Split(m_FilterLocal, " ")
                For i = 0 To FilterWords.GetUpperBound(0)
                    If FilterWords(i) <> "" Then
                        m_Table.Filters.Add(-1, FilterOperator.likemid, FilterWords(i), False, True)
                    End If
                Next
            End If
            'Because Of the filtercontrols are filled from within the table's columnheaders, filters
            'must be transfered to the real table filters, filtering is done by the table control,
            'finally the table control must be arranged to reflect the filtered content
            If m_Table.Filters.Count > 0 OrElse iExistingNrFilters > 0 Then
                'ArrangeColumns moved up because filters must be applied on newly arranged table columns
                ArrangeColumns()
                ' FilterIndexes is created on first use. This method only adds entries and never
                ' removes them. The key equals the value, and ContainsKey guards Hashtable.Add,
                ' which throws on a duplicate key.
                If m_Table.m_T.FilterIndexes Is Nothing Then
                    m_Table.m_T.FilterIndexes = New Hashtable
                End If
                ' Only headers with PictureBehaviour.none, and their postfix columns, are
                ' registered. Measures and column-group headers are not.
                For i = 0 To m_ColumnHeaders.Count - 1
                    With m_ColumnHeaders.Item(i)
                        If m_Table.m_T.FilterIndexes.ContainsKey(.m_FieldIndex) = False AndAlso .m_PictureBehaviour = PictureBehaviour.none Then
                            m_Table.m_T.FilterIndexes.Add(.m_FieldIndex, .m_FieldIndex)
                        End If
                        If .PostfixColumn IsNot Nothing Then
                            If m_Table.m_T.FilterIndexes.ContainsKey(.PostfixColumn.m_FieldIndex) = False AndAlso .PostfixColumn.m_PictureBehaviour = PictureBehaviour.none Then
                                m_Table.m_T.FilterIndexes.Add(.PostfixColumn.m_FieldIndex, .PostfixColumn.m_FieldIndex)
                            End If
                        End If
                    End With
                Next
                For i = 0 To m_RowGCHeaders.Count - 1
                    With m_RowGCHeaders.Item(i)
                        If m_Table.m_T.FilterIndexes.ContainsKey(.m_FieldIndex) = False AndAlso .m_PictureBehaviour = PictureBehaviour.none Then
                            m_Table.m_T.FilterIndexes.Add(.m_FieldIndex, .m_FieldIndex)
                        End If
                        If .PostfixColumn IsNot Nothing Then
                            If m_Table.m_T.FilterIndexes.ContainsKey(.PostfixColumn.m_FieldIndex) = False AndAlso .PostfixColumn.m_PictureBehaviour = PictureBehaviour.none Then
                                m_Table.m_T.FilterIndexes.Add(.PostfixColumn.m_FieldIndex, .PostfixColumn.m_FieldIndex)
                            End If
                        End If
                    End With
                Next
                ' Filtering runs only after ArrangeColumns and the index registration, so it works
                ' on the newly arranged columns.
                m_Table.Filters.Filter()
            End If

        End Sub

        'summary
        '	updates table filters according the content of a assigned filtercontrol
        Friend Sub FilterControlPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
            ' While SetFilterControl fills values, m_FillFiltersControls is True and property
            ' changes do not refresh the data.
            If m_FillFiltersControls = False Then
                Dim bFilter As Boolean = True
                ' bFilter stays True only if no non-text control has a value and the changed
                ' property does not belong to a non-text control. That value is passed as the
                ' first argument of RefreshDataInner.
                For Each FilterControl As Object In m_FilterControls
                    Dim curFilter As Grid.Filters.FilterControl = CType(FilterControl, Grid.Filters.FilterControl)
                    If curFilter.Type <> Grid.Filters.FilterControl.FilterType.Field Then
                        If curFilter.HasValue = True Then
                            bFilter = False
                            Exit For
                        End If
                        If curFilter.Prop Is sender Then
                            bFilter = False
                            Exit For
                        End If
                    End If
                Next
                ' Until the table has been filled once, the refresh never runs with bFilter True.
                If m_GotTableFirst = False Then
                    'Variables are initialized to child forms (editor, formateditor) afterwards. At client registration, namely. This is not enough for a first customization and occurs when.
                    bFilter = False
                End If
                'No automatic filtering when the property is changed by the user.
                If m_IgnoreRefreshData = False Then
                    ' Errors are caught so that a failing refresh does not escape the
                    ' property-change event. Developers see the raw message, other users a
                    ' localized caption, and both cases are logged.
                    Try
                        RefreshDataInner(bFilter, True) 'This one has to reset the selection, because it may be in a just filtered-out location
                    Catch ex As Exception 'No dev tools at client side
                        If Me.IsUserSolutionDeveloper Then
                            BalloonBox(ex.Message, m_txtTitleBW2Notification, "msgbox2", Nothing, Nothing)
                        Else
                            Dim TextContent As String = Me.GetCaptionByKey("BW2CouldNotChangeProperty")
                            BalloonBox(TextContent, m_txtTitleBW2Notification, "msgbox2", Nothing, Nothing)
                        End If
                        m_Portal.Trace.Log(ex, Me)
                    End Try
                End If
            End If
        End Sub
#End Region

        'summary
        '	generates a array of filtercontrols on this instance
        'return	array af filtercontrols
        Public Overloads Function GetFilterControls() As BW2Browser.Forms.Control()
            ' Returns Nothing, not an empty array, when there are no filters. The order follows
            ' m_FilterControls.
            If m_FilterControls.Count > 0 Then
                Dim Filters(m_FilterControls.Count - 1) As BW2Browser.Forms.Control
                For i As Integer = 0 To m_FilterControls.Count - 1
                    Filters(i) = CType(m_FilterControls.Item(i), Grid.Filters.FilterControl).Control
                Next
                Return Filters
            Else
                Return Nothing
            End If
        End Function

        'summary
        '	determines if a filtercontrol on a specified column is already exist or not
        'param	the column indentifier
        'return	true if filtercontrol is exist, otherwise false
        Public Function ExistsFilterControl(ByVal Field As String) As Boolean
            ' The comparison ignores case. When nothing matches, the function returns the Boolean
            ' default, False.
            For Each Filter As Grid.Filters.FilterControl In m_FilterControls
                If String.Equals(Filter.Field, Field, StringComparison.InvariantCultureIgnoreCase) Then
                    Return True
                End If
            Next
        End Function

        Private Sub m_ListFilterControls_OnAddItem(ByRef Item As Tools.ListItem) Handles m_ListFilterControls.OnAddItem
            Dim filter As Grid.Filters.FilterControl
            Dim ItemIndex As Integer = 0
            Dim Description, NewDescription As String
            Dim i As Integer
            If m_ListFilterControls.abf.SelectedItem IsNot Nothing Then
                ' The new item goes after the selected one. With no selection the index stays 0;
                ' if IndexOf finds nothing it returns -1, which also gives 0.
                ItemIndex = Array.IndexOf(m_ListFilterControls.abf.m_Items, m_ListFilterControls.abf.SelectedItem) + 1
            End If
            ' Item is ByRef. When it is Nothing, a new ListItem is created here and handed back to
            ' the caller.
            If Item Is Nothing Then 'If user adds to the listcontrol
                filter = InsertFilterControl(ItemIndex)
                Description = filter.GetDescription
                NewDescription = Description
                ' Keeps captions unique: "Name", then "Name (1)", "Name (2)" and so on.
                Do While m_ListFilterControls.abf.CaptionExists(NewDescription)
                    i = i + 1
                    NewDescription = Description & " (" & i & ")"
                Loop
                Item = New ListItem(filter, NewDescription, m_ListFilterControls.abf)
            Else
                'If user drag and drops filtercontrols within the listcontrol
                If TypeOf Item.Key Is Grid.Filters.FilterControl Then
                    filter = CType(Item.Key, Grid.Filters.FilterControl)
                    InsertFilterControl(ItemIndex, filter)
                Else
                    ' Dropped items that are not filter controls are ignored, without resizing.
                    Exit Sub
                End If
            End If
            Me.OnResize(Me.Position, Me.Size)
            Me.Refresh()
            filter = CType(Item.Key, Grid.Filters.FilterControl)
            ' If nothing is selected after the insert, the first item is selected and shown in the
            ' format tab.
            If m_ListFilterControls.abf.SelectedItem Is Nothing Then
                If m_ListFilterControls.abf.Count > 0 Then
                    m_ListFilterControls.abf(0).Selected = True
                    filter = CType(m_ListFilterControls.abf(0).Key, Grid.Filters.FilterControl)
                End If
            End If
            SetFormatFilterControl(filter, m_EditItem, True)
        End Sub

        Private Sub m_ListFilterControls_AfterRemoveItem(ByVal Item As Tools.ListItem) Handles m_ListFilterControls.AfterRemoveItem
            ' RemoveFilterControl removes the filter held in m_FormatFilter; Item is not passed to
            ' it.
            RemoveFilterControl()
            Me.OnResize(Me.Position, Me.Size)
            Me.Refresh()
            Dim newItem As ListItem = m_ListFilterControls.abf.SelectedItem
            ' After a removal, the format tab shows the selected item, else the first one. With an
            ' empty list it is cleared with Nothing.
            If newItem Is Nothing Then 'No item selected
                If m_ListFilterControls.abf.Count > 0 Then
                    m_ListFilterControls.abf(0).Selected = True 'The first must be selected
                    Dim curFC As Grid.Filters.FilterControl
                    curFC = CType(m_ListFilterControls.abf(0).Key, Grid.Filters.FilterControl)
                    SetFormatFilterControl(curFC, m_EditItem, True)
                Else
                    SetFormatFilterControl(Nothing, m_EditItem, True)
                End If
            Else 'Some item is slected after remove
                SetFormatFilterControl(CType(newItem.Key, Grid.Filters.FilterControl), m_EditItem, True)
            End If
        End Sub

        ''summary
        ''	moves handles of a filtercontrol, the specified positioning the track
        '' the FromIndex param will be overwritten in the function
        'param	the starting index for moving filtercontrols
        Private Sub MoveFilterControls(ByVal FromIndex As Integer, ByVal Position As Point)
            ' An index outside the list does nothing.
            If FromIndex < 0 OrElse FromIndex >= m_FilterControls.Count Then Exit Sub

            ' Any control from FromIndex on that sits exactly on Position is pushed one row down,
            ' plus the upper border, and right by the left border. The recursion then checks the
            ' following controls against the new spot, so the shift cascades. Example:
            ' ButtonHeight 20, distance 4 and upper border 5 move Y from 48 to 77. Only
            ' Control.Position changes; m_Top keeps its value.
            For FromIndex = FromIndex To m_FilterControls.Count - 1
                Dim Filter As Grid.Filters.FilterControl = CType(m_FilterControls.Item(FromIndex), Grid.Filters.FilterControl)
                If Filter.Control.Position.Equals(Position) = True Then
                    Dim Left As Integer = Filter.Control.Position.X + m_FiltersLeftBorder
                    Dim Top As Integer = (Filter.Control.Position.Y + (m_App.CurrentStyle.Metrics.ButtonHeight + m_FiltersDistanceVertical)) + m_FiltersUpperBorder
                    Filter.Control.Position = New Point(Left, Top)
                    MoveFilterControls(FromIndex + 1, Filter.Control.Position)
                End If
                Filter = Nothing
            Next
        End Sub

        'summary
        '	inserts and initializes a new filtercontrol with a empty (generated) filtercontrol object
        Private Function InsertFilterControl(ByVal Index As Integer) As Grid.Filters.FilterControl
            Dim Filter As New Grid.Filters.FilterControl(Me)
            Dim Field As InputControl = CType(m_App.Controls.CreateInstance("InputControl", Me), InputControl)
            Filter.Control = Field
            Filter.CaptionKey = Filter.m_DefaultFilterCaptionKey
            Filter.Datatype = Grid.Filters.FilterControl.FilterDatatypes.Text
            If Filter.Prop Is Nothing Then Filter.SetProp()
            AddHandler Filter.PropertyChanged, AddressOf FilterControlPropertyChanged
            Dim ApplicationMetrics As Forms.Metrics = m_App.CurrentStyle.Metrics
            ' Row offset inside the filter area, for example Index 2 with ButtonHeight 20 and
            ' distance 4 gives 48. Left holds m_FiltersUpperBorder and is added to the Y
            ' coordinate.
            Dim Top As Integer = Index * (ApplicationMetrics.ButtonHeight + m_FiltersDistanceVertical)
            Dim Left As Integer = m_FiltersUpperBorder
            Field.Position = New Point(m_FiltersLeftBorder, Top + Left)
            Filter.m_Top = Top

            ' Width is one third of the control width, for example 900 gives 300.
            Filter.Width(Size.Width) = CInt(Size.Width / 3)
            ' The indexed value sets the horizontal offset for this width. UpdateFilterControls
            ' adds it to the left border, so 0 places the filter at that border.
            Filter(Size.Width) = 0


            ' Existing controls are pushed away before the new filter joins m_FilterControls, so
            ' the new control itself is not moved.
            MoveFilterControls(0, Field.Position)
            m_FilterControls.Insert(Index, Filter)
            FilterControlsVisible = True
            SetFilterControlsHeight()
            Me.OnResize(Me.Position, Me.Size)
            Field.Refresh() 'Avoids extra space
            Return Filter
        End Function

        'summary
        '	inserts and initializes a specified filtercontrol
        'param	the index of the filtercontrol in the list
        'param	the specified filtercontrol object
        'return	the inserted filtercontrol object
        Private Function InsertFilterControl(ByVal Index As Integer, ByVal Filter As Grid.Filters.FilterControl) As Grid.Filters.FilterControl
            Dim Field As InputControl = Filter.Control
            If Filter.Control Is Nothing Then
                Field = CType(m_App.Controls.CreateInstance("InputControl", Me), InputControl)
                Filter.Control = Field
            End If
            ' A GUID is created only when missing, so a filter moved by drag and drop keeps its
            ' GUID.
            If Filter.m_GUID = "" Then
                Filter.m_GUID = System.Guid.NewGuid.ToString()
            End If
            If Filter.CaptionKey = "" Then
                Filter.CaptionKey = Filter.m_DefaultFilterCaptionKey
            End If

            ' Non-switch text filters keep the Text datatype. Other filters get a property here
            ' only if they have none.
            If Filter.Datatype = Grid.Filters.FilterControl.FilterDatatypes.Text _
     AndAlso Filter.Type <> Grid.Filters.FilterControl.FilterType.SwitchFalse _
     AndAlso Filter.Type <> Grid.Filters.FilterControl.FilterType.SwitchTrue Then
                Filter.Datatype = Grid.Filters.FilterControl.FilterDatatypes.Text
            ElseIf Filter.Prop Is Nothing Then
                Filter.SetProp()
            End If
            AddHandler Filter.PropertyChanged, AddressOf FilterControlPropertyChanged
            Dim ApplicationMetrics As Forms.Metrics = m_App.CurrentStyle.Metrics
            ' Top comes from the current count, not from Index. A dropped control is therefore
            ' placed below the last row, while its list position is still Index.
            Dim Top As Integer = m_FilterControls.Count * (ApplicationMetrics.ButtonHeight + m_FiltersDistanceVertical)
            Dim Left As Integer = m_FiltersUpperBorder
            Field.Position = New Point(m_FiltersLeftBorder, Top + Left)
            Filter.m_Top = Top
            Filter.Width(Size.Width) = CInt(Size.Width / 3)

            Filter(Size.Width) = 0

            m_FilterControls.Insert(Index, Filter)
            FilterControlsVisible = True
            SetFilterControlsHeight()
            Me.OnResize(Me.Position, Me.Size)
            Field.Refresh()

            Return Filter
        End Function

        'summary
        '	removes a specified filtercontrol from the filtercontrollist
        Private Sub RemoveFilterControl()
            ' Without a format filter, or with an empty list, nothing is removed.
            If m_FormatFilter Is Nothing OrElse m_FilterControls.Count <= 0 Then Exit Sub
            ' The loop must exit right after Remove, because changing m_FilterControls inside For
            ' Each would throw on the next step.
            For Each iFilter As Object In m_FilterControls
                Dim Filter As Grid.Filters.FilterControl = CType(iFilter, Grid.Filters.FilterControl)
                If Filter Is m_FormatFilter Then
                    RemoveHandler Filter.PropertyChanged, AddressOf FilterControlPropertyChanged
                    Filter.Control.Dispose()
                    Filter.Control = Nothing
                    'Remove filter from column header
                    If Not Filter.Header Is Nothing Then
                        Filter.Header.RemoveFilter(Filter)
                    End If
                    m_FilterControls.Remove(Filter)
                    Exit For
                End If
            Next
            ' The height is recalculated even when no filter matched.
            SetFilterControlsHeight()
        End Sub

        'summary
        '	set the value of a filtercontrol which specified by a field
        'param	the column (filtercontrol) identifier
        'param	the value of the fitlercontrol
        Public Sub SetFilterControl(ByVal Field As String, ByVal Value As String)
            ' Suppresses the refresh in FilterControlPropertyChanged while the value is set. Only
            ' the first field match (case-insensitive) receives the value.
            m_FillFiltersControls = True
            For Each Filter As Grid.Filters.FilterControl In m_FilterControls
                If String.Equals(Filter.Field, Field, StringComparison.InvariantCultureIgnoreCase) Then
                    Filter.Prop.Value = Value
                    Exit For
                End If
            Next
            m_FillFiltersControls = False
        End Sub

        'summary
        '	insert the new filter controls to the list using the orders of the tab-indeces
        Private Sub SetFilterControlsTabIndices()
            If m_FilterControls.Count > 0 Then
                Dim lngValues(m_FilterControls.Count - 1) As Long
                Dim intIndices(m_FilterControls.Count - 1) As Integer

                ' Build the arrays
                For i As Integer = 0 To m_FilterControls.Count - 1
                    With CType(m_FilterControls.Item(i), Grid.Filters.FilterControl)
                        ' Sort key for the tab order. The divider term is multiplied by
                        ' m_FiltersHeight, so any step in m_LeftDivider outweighs any m_Top inside
                        ' the filter area. Example with width 900 and height 120: divider 0, top
                        ' 48 gives 48, while divider 0.5, top 0 gives 54000. Controls are
                        ' therefore ordered by horizontal position first, then top to bottom.
                        lngValues(i) = CLng(.m_LeftDivider * Size.Width * m_FiltersHeight + .m_Top)
                    End With
                    intIndices(i) = i
                Next i

                ' Now sort both arrays, the values by ascending and 
                ' the indices accordingly
                Array.Sort(lngValues, intIndices)

                ' now set the controls: the index is the same as the position within the array
                For i As Integer = 0 To intIndices.GetUpperBound(0)
                    ' Tab indices start at 1 in sort order. Array.Sort is not stable, so controls
                    ' with equal keys may come in any order.
                    With CType(m_FilterControls.Item(intIndices(i)), Grid.Filters.FilterControl)
                        .Control.TabStop = True
                        .Control.TabIndex = i + 1
                    End With
                Next
            End If
        End Sub

        'summary
        '	initially calculates the top coordinations for each filtercontrol and updates their locations
        Private Sub UpdateFilterControls()
            If m_FilterControls.Count > 0 Then
                Dim Top As Integer = m_FiltersUpperBorder
                Dim Left As Integer = m_FiltersLeftBorder
                For Each Filter As Grid.Filters.FilterControl In m_FilterControls
                    ' Positions are rebuilt from m_Top and the stored horizontal offset. Shifts
                    ' made by MoveFilterControls that are not stored in m_Top are replaced here.
                    Filter.Control.Position = New Point(Filter(Me.Size.Width) + Left, Filter.m_Top + Top)
                Next
                SetFilterControlsHeight()
            End If
        End Sub

        'summary
        '	 sets the filtercontrols heigth by the bottom of highest filtercontrol
        Private Sub SetFilterControlsHeight()
            ' An empty list falls back to the minimum height.
            If m_FilterControls.Count <= 0 Then
                m_FiltersHeight = m_MinFiltersHeight
                Exit Sub
            End If
            Dim HighestFilterControlTop As Integer
            For Each FilterControl As Object In m_FilterControls
                Dim Filter As Grid.Filters.FilterControl = CType(FilterControl, Grid.Filters.FilterControl)
                If (Filter.m_Top + m_App.CurrentStyle.Metrics.ButtonHeight) > HighestFilterControlTop Then
                    HighestFilterControlTop = Filter.m_Top + m_App.CurrentStyle.Metrics.ButtonHeight
                End If
            Next
            ' Bottom of the lowest control plus both borders. Example: top 48, ButtonHeight 20,
            ' borders 5 and 5 give 78, raised to the minimum if smaller.
            m_FiltersHeight = HighestFilterControlTop + m_FiltersLowerBorder + m_FiltersUpperBorder
            If m_FiltersHeight < m_MinFiltersHeight Then m_FiltersHeight = m_MinFiltersHeight
        End Sub

        Friend Function GetFilterColumn(ByVal Fieldname As String, ByVal Translation As String, ByVal Format As String) As Grid.TGHeaders.TGHeader
            Dim header As Grid.TGHeaders.TGHeader
            ' Headers are searched in this order: pool, row group, hidden, then either column
            ' group and measures (OLAP) or the plain column headers. The first match wins.
            If header Is Nothing Then header = GetFilterColumnInHeaders(m_PoolHeaders, Fieldname, Translation, Format)
            If header Is Nothing Then header = GetFilterColumnInHeaders(m_RowGCHeaders, Fieldname, Translation, Format)
            If header Is Nothing Then header = GetFilterColumnInHeaders(m_HiddenHeaders, Fieldname, Translation, Format)
            If m_Style = StyleTypes.OLAP Then
                If header Is Nothing Then header = GetFilterColumnInHeaders(m_ColGCHeaders, Fieldname, Translation, Format)
                If header Is Nothing Then header = GetFilterColumnInHeaders(m_MeasuresHeaders, Fieldname, Translation, Format)
            Else
                If header Is Nothing Then header = GetFilterColumnInHeaders(m_ColumnHeaders, Fieldname, Translation, Format)
            End If
            Return header
        End Function
        Private Function GetFilterColumnInHeaders(ByVal Hdrs As Grid.TGHeaders, ByVal Fieldname As String, ByVal Translation As String, ByVal Format As String) As Grid.TGHeaders.TGHeader
            For i As Integer = 0 To Hdrs.Count - 1
                ' A header matches only if translation, field name and format are all equal. With
                ' no match, Nothing is returned.
                If Hdrs.Item(i).Translation = Translation AndAlso Hdrs.Item(i).FieldName = Fieldname AndAlso Hdrs.Item(i).m_TranslateFormat = Format Then
                    Return Hdrs.Item(i)
                End If
            Next
        End Function

        Private Sub AttachFilters()
            Dim bSC As Boolean = m_IgnoreRefreshData
            ' Refresh is suppressed while filters are initialized. Finally restores the previous
            ' value even on error, so a caller's suppression stays in force.
            m_IgnoreRefreshData = True
            Try
                For Each CurrentFilterControl As Grid.Filters.FilterControl In m_FilterControls
                    'Initialize Filtercontrol

                    CurrentFilterControl.SetProp()
                    CurrentFilterControl.SetCaption()
                    'initialisation of the filter on "select" need the all columns filter operator
                    '-> if filter is on "all columns" don't continue to search the header
                    If CurrentFilterControl.Type = Grid.Filters.FilterControl.FilterType.Field _
                        AndAlso String.Equals(CurrentFilterControl.Field, "all columns", StringComparison.InvariantCultureIgnoreCase) = False _
                        AndAlso CurrentFilterControl.Header Is Nothing Then
                        Dim tgHeader As Grid.TGHeaders.TGHeader
                        tgHeader = GetFilterColumn(CurrentFilterControl.Field, CurrentFilterControl.Translation, CurrentFilterControl.Format)
                        If Not tgHeader Is Nothing Then
                            tgHeader.AddFilter(CurrentFilterControl) 'Add filter to column header
                            CurrentFilterControl.SetProp() 'set prop and datatype because of  datatype from columnheader may have changed by change of format template
                        End If
                    End If
                Next
            Finally
                m_IgnoreRefreshData = bSC
            End Try
        End Sub

#End Region
    End Class
End Namespace
