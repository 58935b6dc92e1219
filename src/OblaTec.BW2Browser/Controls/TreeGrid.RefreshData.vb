' Refreshes a tree grid's data and rebuilds what is derived from it: the column indices,
' translated columns, node structure, selection, record count and menu states. RefreshDataInner
' can reload m_Table or keep it. It then lets external handlers change the table, resolves field
' indices, applies local filters, builds nodes and restores the previous selection.
' SetFieldIndices passes one case-insensitive name set through SetHeadersIndices, SetHeaderIndex
' and AddTranslatedColumn, so generated column names are not claimed twice in one pass. Each
' derived column (translated, RTF-converted, prefixed) reads the column produced by the previous
' step, and the header's m_FieldIndex ends on the last one.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Drawing.Design
Imports System.Windows.Forms.Design
Imports System.Web
Imports Nortavex.FormScripts
Imports OblaTec.BW2Browser.Data
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos

Namespace Controls
Partial Public Class TreeGrid
    Inherits Control
    Implements IScrollable
    Implements IFilterable
    Implements IUpdatableGridInfo


    ''' <summary>
    ''' An empty field name, or one that is not a column of m_Table, triggers a full RefreshData. An
    ''' existing column only needs its indices and nodes recomputed, followed by a resize and
    ''' repaint, without fetching data again.
    ''' </summary>
    Private Sub RefreshColumnChange(ByVal FieldName As String)
        If Not FieldName = "" AndAlso m_Table.Columns.Exists(FieldName) Then
            SetFieldIndices(False)
            SetNodes(True)
            OnResize(Position, Size)
            Refresh()
            Return
        End If
        RefreshData()
    End Sub

    Private Sub RefreshDataInner(ByVal KeepTable As Boolean, Optional ByVal CheckHierarchicalError As Boolean = True)
        ' Returns before the hourglass is shown, so the Finally block never runs EndHourglass
        ' without a matching Hourglass call.
        If m_IgnoreRefreshData Then Return
        SetEventControls()

        Try

            m_App.Hourglass()
            m_RefreshingData = True

            If m_WaitForFilter Then

                'User has asked to wait for filter
                If AreDBFiltersEmpty() Then

                    'But at design, there are no filters, so let's clean the table.
                    m_Table.Clear()
                    ' Setting KeepTable here skips the query below, so the grid stays empty until
                    ' a filter is given.
                    KeepTable = True

                End If

            End If

            ' Both the remembered row index and the current IDs are captured before any reload,
            ' because a reload replaces the rows they point to.
            m_RememberedCurrentRow = m_Table.CurrentRowIndex

            'Keep identification of current or seleceted row(s)
            Dim CurrentIDs As CurrentIDs = GetCurrentIDs()
            Dim GotTableException As Boolean = False

            If Not KeepTable Then

                ' Only runs when fresh data is fetched; a kept table is reused as it is.
                m_Rules.ReplaceValues()

                Dim SaveWhere As String = m_SQLWhere
                Dim NewHierarchicalData As Boolean

                ' A new hierarchical item whose business object uses tree structures can have no
                ' rows yet, so the load is limited to return none.
                NewHierarchicalData = (m_Style = StyleTypes.Hierarchical) AndAlso Container.ControlDataProvider.IsNew AndAlso InStr(Container.BusinessItem.BusinessObject.Tables.ToLower(System.Globalization.CultureInfo.InvariantCulture), "treestructures") > 0
                If NewHierarchicalData Then
                    If m_SQLWhere = "" Then
                        m_SQLWhere = "0=1"
                    Else
                        ' Appending a false condition keeps the existing filter valid. For
                        ' example, "Status=1" becomes "Status=1 AND 0=1", which no row satisfies.
                        m_SQLWhere &= " AND 0=1"
                    End If
                End If
                Try
                    ' A session failure must reach the caller. Any other load failure only sets
                    ' GotTableException, and the refresh continues with whatever m_Table holds.
                    GetTable("")
                Catch se As OblaTec.BW2Global.SessionException
                    Throw
                Catch
                    GotTableException = True
                End Try
                If NewHierarchicalData Then
                    ' The original WHERE clause is restored so that later refreshes are not
                    ' limited to an empty result.
                    m_SQLWhere = SaveWhere
                End If

            End If

            'Handle external Behaviors to modify the table
            If RaiseRefreshingData(m_Table, True) Then
                ' When a handler reports that it changed the table, extra columns are added. Any
                ' pending selection IDs are used once to restore the selection and then cleared.
                AddSpecificColumns()
                CurrentIDs.m_LastSelectedIDs = m_NewSelectionIDs
                m_NewSelectionIDs = Nothing
            End If

            m_invalidData = False
            If Not SortEnabled Then
                ' With sorting disabled, column sort markers are cleared. For a kept table with an
                ' ORDER BY, the sort columns are set again from it, because no new query applies
                ' the order.
                ClearSortColumns(m_ColumnHeaders)
                If Not m_SQLOrderBy = "" Then
                    If KeepTable Then
                        SetSortOrderByColumns()
                    End If
                End If
            End If

            ' Field indices are kept as they are when the table was not reloaded or the load
            ' failed, since the columns may not have changed.
            SetFieldIndices(KeepTable Or GotTableException)

            'We set the dimension
            If Not KeepTable AndAlso m_Style = StyleTypes.OLAP AndAlso Not m_CubeBI Is Nothing AndAlso m_MeasuresHeaders.Count > 0 Then
                ' Completing the cube only makes sense on freshly loaded rows that have measures
                ' to show.
                CubeCompleteTable()
            End If

            If HasTableFilters() Then
                ' The change flag is reset before filtering, so only edits made after this refresh
                ' count as pending.
                m_FilterLocal_Changed = False
                ApplyTableFilters()
            End If

            ' Nodes are built after indices and filters, because grouping and sorting read the
            ' resolved columns and the filtered rows.
            SetNodes(True)

            ' Reselects the rows that match the IDs captured before the reload. Their positions
            ' may differ if the data changed.
            SelectCurrentRow(CurrentIDs)

            UpdateRecordCount()

            Try
                ' Errors from DataRefreshed handlers are logged and swallowed. A failure in
                ' logging is ignored too, so the refresh always goes on to the remaining steps.
                RaiseEvent DataRefreshed(Me)
            Catch e As Exception
                Try
                    m_Portal.Trace.Log(e, Me)
                Catch
                End Try
            End Try

            Try
                RaiseAfterRefreshingData()
            Catch eAfterRefreshingDataException As Exception
                ' An error from the after-refresh behavior is shown to the user instead of
                ' stopping the refresh.
                ShowStatementError(eAfterRefreshingDataException)
            End Try

            m_GotTableFirst = True

            'Update Menu Items (please do not remove !)
            If m_Style = StyleTypes.Hierarchical Then
                SetIndentOutdentEnabled()
                If MenuItem.KeyExists("SaveTree") Then MenuItem.Item("SaveTree").Enabled = IsMenuItemEnabled("SaveTree")
                If MenuItem.KeyExists("Remove") Then MenuItem.Item("Remove").Enabled = IsMenuItemEnabled("Remove")
            Else
                If MenuItem.KeyExists("SearchText") Then MenuItem.Item("SearchText").Enabled = IsMenuItemEnabled("SearchText")
                If MenuItem.KeyExists("DeleteItem") Then MenuItem.Item("DeleteItem").Enabled = IsMenuItemEnabled("DeleteItem")
            End If
            If MenuItem.KeyExists("NewItem") Then MenuItem.Item("NewItem").Enabled = IsMenuItemEnabled("NewItem")
            If MenuItem.KeyExists("OpenItem") Then MenuItem.Item("OpenItem").Enabled = IsMenuItemEnabled("OpenItem")
            If MenuItem.KeyExists("SeriesMutation") Then MenuItem.Item("SeriesMutation").Enabled = IsMenuItemEnabled("SeriesMutation")

            UpdateCubeLastRefreshMenuItem()

            If m_Style = StyleTypes.Hierarchical Then
                ' The hierarchy consistency check can be turned off by the caller through
                ' CheckHierarchicalError.
                If CheckHierarchicalError Then CheckHierarchicalGrid()
            End If

            OnResize(Position, Size)

            ' Scrolls only when the selected row is off screen, so a visible selection does not
            ' move the view.
            If Not SelectionVisible() Then
                ScrollToSelection()
            End If

            ' The flag is cleared before the display is invalidated and the chart or external
            ' control is updated. It is cleared again in Finally, so it is reset even when an
            ' exception occurs.
            m_RefreshingData = False

            InvalidateDisplay()
            ''The display will be invalidated

            ''Take care is Chart is active
            If IsInChartMode() Then
                ChartUpdate()
            ElseIf IsExternalControlVisible() Then
                'SelectedItem is my be required by component
                ExternalControlRefreshData()
            End If

            RaiseQueryMenuItemEnabled()

            m_TB_Standard.Refresh()
        Finally
            ' Always ends the hourglass started at the top, whatever path the refresh took.
            m_App.EndHourglass()
            m_RefreshingData = False
        End Try

    End Sub

    Private Sub UpdateRecordCount()
        If Not m_TB_Standard.Exists("RecordCount") Then Return
        ' The caption shows the current row number over the total row count. For example, row 3 of
        ' 50 gives "3/50", and "3/50+" when more data can still be fetched.
        Dim rowIndex = GetRowNo(m_Table.CurrentRowIndex)
        If IsAbleToReceiveMoreData Then
            m_TB_Standard.Item("RecordCount").CurrentCaption = CStr(rowIndex) + "/" + CStr(m_Table.RowCount) + "+"
            Dim tooltip = GetCaptionByKey("TTTGridNumberOfRecordsMoreData")
            m_TB_Standard.Item("RecordCount").CurrentToolTipText = tooltip
        Else
            m_TB_Standard.Item("RecordCount").CurrentCaption = CStr(rowIndex) + "/" + CStr(m_Table.RowCount)
            Dim tooltip = GetCaptionByKey("TTTGridNumberOfRecords")
            m_TB_Standard.Item("RecordCount").CurrentToolTipText = tooltip
        End If
        ' First/last navigation states depend on the current row, so they are updated along with
        ' the counter.
        If MenuItem.KeyExists("GotoFirst") Then MenuItem.Item("GotoFirst").Enabled = IsMenuItemEnabled("GotoFirst")
        If MenuItem.KeyExists("GotoLast") Then MenuItem.Item("GotoLast").Enabled = IsMenuItemEnabled("GotoLast")
    End Sub

    ''' <summary>
    ''' Checks that the configured ID column, and the BO ID column when one is set, exist among the
    ''' business object's properties.
    ''' </summary>
    Private Sub CheckBOInfoIDColumnsInner(BOInfo As BusinessObjectInfo)

        Dim KeyExits As Boolean
        Dim BOIDColumnExists As Boolean = True

        KeyExits = BOInfo.PropertyInfos.KeyExists(m_IDColumn)
        If Not m_BOIDColumn = "" Then
            BOIDColumnExists = BOInfo.PropertyInfos.KeyExists(m_BOIDColumn)
        End If
        If Not KeyExits OrElse Not BOIDColumnExists Then


            ' The caption's [{IDColumn}] and [{BOIDColumn}] placeholders are replaced with the
            ' configured column names.
            Dim txtError As String = GetCaptionByKey("BW2CheckConfiguration")

            ''[{IDColumn}] => Column Name of your table containing the "IDs" of your row-items. Often = "ID_"
            ''[{BOIDColumn}] => Column Name of your table contains each "BusinessObject ID" when you have several diferent BusinessObjets in the same result

            txtError = Replace(txtError, "[{IDColumn}]", m_IDColumn)
            txtError = Replace(txtError, "[{BOIDColumn}]", m_BOIDColumn)
            Dim e As New Exception(txtError)
            ' Displaying and tracing are wrapped so that a failure there is only traced. The
            ' configuration exception is still thrown afterwards.
            Try
                BalloonBox(txtError, m_txtTitleBW2StatementError, "msgbox2", Nothing, Nothing)
                TraceError(e)
            Catch ex As Exception
                m_Portal.Trace.BW2Trace(ex, Me) ''Needed to be sur that Trace won't damage ApplicationInfo
            End Try
            Throw e
        End If
    End Sub

    Private Sub CheckBOInfoIDColumns()

        If TypeOf DefaultBusinessObjectInfo Is BusinessObjectInfo Then
            CheckBOInfoIDColumnsInner(DefaultBusinessObjectInfo)


        ElseIf TypeOf DefaultBusinessObjectInfo Is BusinessObjectGroupInfo Then

            ' A group lists its member IDs separated by commas. For "12,15", business object infos
            ' 12 and 15 are each checked. A non-numeric entry fails in the Long conversion.
            Dim BOInfoStrings = Split(CType(DefaultBusinessObjectInfo, BusinessObjectGroupInfo).MembersID, ",")

            For i = 0 To BOInfoStrings.GetUpperBound(0)
                CheckBOInfoIDColumnsInner(m_Portal.ConfigurationInfo.BusinessObjectInfos(CType(BOInfoStrings(i), Long)))
            Next
        End If

    End Sub

    ''' <summary>
    ''' Decides whether a change to a business object item concerns this grid, so the grid knows
    ''' when it should react.
    ''' </summary>
    Private Function IsDataRelevant(ByVal BOInfo As BusinessObjectInfo, Optional ByVal ItemID As Int64 = 0, Optional CreatingItem As Boolean = False) As Boolean
        If NotYetVisible Then Return False

        If DefaultBusinessObjectInfo Is Nothing Then
            ' Without a default business object, relevance can only be proven from rows already
            ' loaded. A new item cannot be in them yet.
            If CreatingItem OrElse m_Table Is Nothing Then
                Return False
            End If

            If m_Table.Columns.Exists(If(m_BOIDColumn, "")) Then
                If m_Table.Columns.Exists(If(m_IDColumn, "")) Then
                    ' The item counts as relevant only if its ID is found in the table and that
                    ' row's BO ID equals the changed object's ID.
                    Dim RowIndex = m_Table.GetRowIndex(ItemID, m_IDColumn)

                    If RowIndex >= 0 AndAlso RowIndex < m_Table.RowCount AndAlso _
                       BOInfo.ID = CLng(m_Table.GetValue(RowIndex, m_BOIDColumn)) Then ' Could be use when BOIDColumn might be AppID
                        Return True
                    End If
                End If
            End If

            'We do not know current grid Content and could not find an item 
            Return False

        ElseIf TypeOf DefaultBusinessObjectInfo Is BusinessObjectInfo Then
            ' For a single business object, relevance is decided by GUID equality alone; ItemID is
            ' not used.
            If DefaultBusinessObjectInfo.GUID = BOInfo.GUID Then Return True
        ElseIf TypeOf DefaultBusinessObjectInfo Is BusinessObjectGroupInfo Then
            ' For a group, the changed object is relevant if its GUID appears in the
            ' comma-separated member GUID list.
            Dim BOInfoStrings = Split(CType(DefaultBusinessObjectInfo, BusinessObjectGroupInfo).MembersGUID, ",")
            For i = 0 To BOInfoStrings.GetUpperBound(0)
                If BOInfoStrings(i) = BOInfo.GUID Then Return True
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Read-only because of the parent: read protection always applies. Otherwise the lock state or
    ''' the parent's read-only flag decides.
    ''' </summary>
    Private Function ROByParent() As Boolean

        If Protection = RoleProtector.ProtectionLevel.Read Then
            Return True
        End If

        ' The item is locked by someone else when it is locked but not reserved.
        If Container.BusinessItem.Locked AndAlso Not Container.BusinessItem.Reserved Then
            ' With the default lock behavior, only hierarchical grids and click-edit grids become
            ' read-only. Any explicit setting other than False makes the grid read-only.
            If m_LockBehaviour = TriState.UseDefault Then
                If m_Style = StyleTypes.Hierarchical OrElse m_EditStyle = EditStyleTypes.ClickEdit Then
                    Return True
                End If
            ElseIf m_LockBehaviour <> TriState.False Then
                Return True
            End If
        End If
        If Me.UseParentReadOnlyState Then
            Return Container.ControlDataProvider.ReadOnly
        End If
        Return False
    End Function

    Private Sub SetFieldIndices(ByVal KeepFields As Boolean)
        ' The set is case-insensitive and shared across all header groups, so a generated column
        ' name is used by at most one header.
        Dim HTNames As HashSet(Of String) = New HashSet(Of String)(StringComparer.InvariantCultureIgnoreCase)
        SetHeadersIndices(m_HiddenHeaders, HTNames, KeepFields)
        SetHeadersIndices(m_PoolHeaders, HTNames, KeepFields)
        SetHeadersIndices(m_RowGCHeaders, HTNames, KeepFields)
        ' OLAP grids index their column-grouping and measure headers instead of the plain column
        ' headers.
        If m_Style = StyleTypes.OLAP Then
            SetHeadersIndices(m_ColGCHeaders, HTNames, KeepFields)
            SetHeadersIndices(m_MeasuresHeaders, HTNames, KeepFields)
        Else
            SetHeadersIndices(m_ColumnHeaders, HTNames, KeepFields)
        End If
    End Sub

    Private Sub SetHeadersIndices(ByVal Headers As Grid.TGHeaders, ByVal HTNames As HashSet(Of String), ByVal KeepFields As Boolean)
        Dim Header As Grid.TGHeaders.TGHeader

        For i As Integer = 0 To Headers.Count - 1
            Header = Headers(i)
            ' A header is considered only if its field is available, either in the cache or as a
            ' table column.
            If CacheExists(Header.FieldName) OrElse m_Table.Columns.Exists(Header.FieldName) Then
                ' Only headers that show, request, decorate or apply rules to data get an index.
                ' An untranslated field with a global rule also needs one.
                If Header.IsVisible OrElse Header.GetData OrElse Not Header.m_IsPrePostfixColumnOf = "" OrElse Header.HasRules OrElse
                   (Header.Translation = "" AndAlso HasGlobalRule(Header.FieldName)) Then
                    SetHeaderIndex(Header, HTNames, KeepFields)
                End If
            End If
        Next
        ' Runs once per header group, after that group's translated columns have been set up.
        m_Table.DoFullTranslation()

    End Sub

    Private Sub SetHeaderIndex(ByVal Header As Grid.TGHeaders.TGHeader, ByVal HTNames As HashSet(Of String), ByVal KeepFields As Boolean)
        ' Uses the real column directly when the field is in the table (or not cached) and has no
        ' translation. Otherwise a related, translated column is built.
        If (Not CacheExists(Header.FieldName) OrElse m_Table.Columns.Exists(Header.FieldName)) _
           AndAlso Header.Translation = "" Then

            m_Table.Columns.Column(Header.FieldName).ValueFormat = Header.ValueFormat(False)
            Header.m_FieldIndex = m_Table.Columns.Column(Header.FieldName).Index
        Else
            AddTranslatedColumn(Header, HTNames, True)
        End If
        ' Each later step reads from the column produced by the previous one. A header with a
        ' translation, RTF conversion and a prefix goes source, translated column, plain text
        ' column, prefixed column, and m_FieldIndex ends on the last.
        Dim LastTranslatedIndex = Header.m_FieldIndex
        If Header.m_ConvertRTF Then
            AddConvertedRTF(Header, HTNames, LastTranslatedIndex)
            LastTranslatedIndex = Header.m_FieldIndex
        End If
        If Not Header.m_TranslationPrefix = "" Then
            AddTranslatePrefix(Header, HTNames, LastTranslatedIndex)
            LastTranslatedIndex = Header.m_FieldIndex
        End If
    End Sub

    Private Sub AddTranslatedColumn(ByVal Header As Grid.TGHeaders.TGHeader, ByVal HTNames As HashSet(Of String), ByVal TranslateColumn As Boolean)
        Dim TranslatedName As String = ""
        Dim ColumnTranslate As String = Header.FieldName
        ' With no translation, the lookup is keyed on the row ID column instead of the field
        ' itself.
        If Header.Translation = "" Then
            ColumnTranslate = IDColumn
        End If
        ' TranslateColumn is False when called for RTF or prefix steps, which need a plain string
        ' column instead of a translated one.
        If TranslateColumn AndAlso m_Table.Columns.Exists(ColumnTranslate) Then

            Dim Translate As String = Header.m_TranslateFormat
            Dim TranslateColumnReplace As String = Header.Translation
            Dim TranslatedDataType As DataTypeEnum

            If Header.Translation = "" Then
                ' The format then refers to the field by name, so the related column takes that
                ' field's value for the row's ID.
                Translate = "[{" & Header.FieldName & "}]"
                TranslateColumnReplace = IDColumn
                Header.m_TranslatedName = Header.FieldName
                TranslatedDataType = Header.m_DataType
            Else
                TranslatedDataType = GetCachePropertyDatatype(Translate)
            End If

            ' VB groups this as (name set AndAlso name not yet used) OrElse ConvertRTF. The
            ' header's existing name is reused when no other header in this pass has claimed it.
            If Not Header.m_TranslatedName = "" AndAlso Not HTNames.Contains(Header.m_TranslatedName) OrElse Header.m_ConvertRTF Then


                TranslatedName = Header.m_TranslatedName
                If m_Table.Columns.Exists(TranslatedName) Then
                    'Case where grid is loaded twice without Close
                    If Not m_Table.Columns.Column(TranslatedName).IsRelated Then
                        Try
                            ' An existing column that is not related is turned into one linked to
                            ' the source column, for example when the grid is loaded again without
                            ' closing.
                            m_Table.Columns.RefreshRelated(TranslatedName, _
                                                           ColumnTranslate, _
                                                           m_Table.Columns.Column(TranslatedName).Index, _
                                                           Translate, _
                                                           TranslateColumnReplace, _
                                                           m_Portal, _
                                                           Header.m_FullTranslateStatement,
                                                           TranslatedDataType)
                        Catch ex As Exception
                            TraceError(ex)
                        End Try
                    Else
                        ' An already related column gets its translation format set again, and its
                        ' link to the source column's current index is updated.
                        m_Table.Columns.Column(TranslatedName).Translate(Translate, _
                                                                         TranslateColumnReplace, _
                                                                         Header.m_FullTranslateStatement)
                        m_Table.Columns.UpdateChildren(m_Table.Columns.Column(TranslatedName).Index, _
                                                       ColumnTranslate, _
                                                       Header.m_FieldIndex)
                    End If
                Else
                    m_Table.Columns.AddRelated(TranslatedName, _
                                                ColumnTranslate, _
                                                Translate, _
                                                TranslateColumnReplace, _
                                                m_Portal, _
                                                Header.m_FullTranslateStatement,
                                                TranslatedDataType)
                End If
            Else
                ' The name is taken or missing, so a new name derived from the field name is
                ' generated.
                TranslatedName = GetNewTranslatedName(Header.FieldName)
                m_Table.Columns.AddRelated(TranslatedName, _
                                           ColumnTranslate, _
                                           Translate, _
                                           TranslateColumnReplace, _
                                           m_Portal, _
                                           Header.m_FullTranslateStatement,
                                           TranslatedDataType)
            End If
            ' For RTF headers the stored name is left as it is.
            If Not Header.m_ConvertRTF Then Header.m_TranslatedName = TranslatedName
        Else
            'If the node column is our real column (i.e. no translation involved). We simply create a real node.
            If Not Header.m_TranslatedName = "" AndAlso Not HTNames.Contains(Header.m_TranslatedName) Then
                TranslatedName = Header.m_TranslatedName
                If Not m_Table.Columns.Exists(TranslatedName) Then
                    ' A column left over from an earlier load is reused; only a missing one is
                    ' created.
                    m_Table.Columns.Add(TranslatedName, DataTypeEnum.tString)
                End If
            Else
                TranslatedName = GetNewTranslatedName(Header.FieldName)
                m_Table.Columns.Add(TranslatedName, DataTypeEnum.tString)
            End If
            Header.m_TranslatedName = TranslatedName
        End If
        ' The header now points at the newly produced column, and the name is recorded so that
        ' other headers do not reuse it.
        Header.m_FieldIndex = m_Table.Columns.Column(TranslatedName).Index
        m_Table.Columns.Column(TranslatedName).ValueFormat = Header.ValueFormat(False)

        HTNames.Add(TranslatedName)
    End Sub

    Private Sub AddConvertedRTF(ByVal Header As Grid.TGHeaders.TGHeader, ByVal HTNames As HashSet(Of String), ByVal LastTranslatedIndex As Integer)
        Dim rtb As RichTextBox
        Dim rtfToConvert As String

        ' Values are read from the previous step's column and written as plain text into a new
        ' string column.
        If Header.m_ConvertRTF Then
            AddTranslatedColumn(Header, HTNames, False)
            Try
                For r As Integer = 0 To m_Table.RowCount - 1
                    rtfToConvert = CStr(m_Table.GetValue(r, LastTranslatedIndex))
                    ' RTF is detected by a case-insensitive "{\rtf" start. Only values of at least
                    ' five characters are checked.
                    If Not rtfToConvert = "" AndAlso rtfToConvert.Length > 4 AndAlso rtfToConvert.Substring(0, 5).ToLower(System.Globalization.CultureInfo.InvariantCulture) = "{\rtf" Then
                        ' One RichTextBox is created on first need and reused for all rows, then
                        ' disposed in Finally.
                        If rtb Is Nothing Then
                            rtb = New RichTextBox
                        End If
                        ' Text is cleared first. If the RTF cannot be parsed, the result is then
                        ' an empty string, not the previous row's text.
                        rtb.Text = ""
                        Try
                            rtb.Rtf = rtfToConvert
                        Catch exChangeRTF As Exception

                        End Try
                        rtfToConvert = rtb.Text
                    Else
                        If Not rtfToConvert = "" AndAlso rtfToConvert.Length > 8 AndAlso rtfToConvert.Substring(0, 8).ToLower(System.Globalization.CultureInfo.InvariantCulture) = "<bw2html" Then
                            Try
                                rtfToConvert = FormattedTextConverter.Html2Text(rtfToConvert)

                            Catch exHTML2Text As Exception
                            End Try
                        ElseIf TextConverter.IsHtml(rtfToConvert) Then
                            Try
                                ' HTML of 50000 characters or more is not parsed and is shown as
                                ' "...".
                                If rtfToConvert.Length < 50000 Then
                                    rtfToConvert = TextConverter.ExtractTextFromHTMLBody(rtfToConvert)
                                Else
                                    rtfToConvert = "..."
                                End If
                            Catch exHTML2Text As Exception
                            End Try
                        Else
                            ' For other text, each line break is replaced by a space so that the
                            ' cell shows a single line.
                            rtfToConvert = Replace(Replace(Replace(rtfToConvert, vbCrLf, " "), vbCr, " "), vbLf, " ")
                        End If
                    End If
                    m_Table.SetValue(r, Header.m_FieldIndex, rtfToConvert)
                Next
            Finally
                If rtb IsNot Nothing Then
                    rtb.Dispose()
                End If
                rtb = Nothing
            End Try

        End If
    End Sub

    Private Sub AddTranslatePrefix(ByVal Header As Grid.TGHeaders.TGHeader, ByVal HTNames As HashSet(Of String), ByVal LastTranslatedIndex As Integer)
        Dim firstChar As String
        Dim str As String
        Dim boGuid As String
        Dim BOInfo As BusinessObjectInfo

        If Not Header.m_TranslationPrefix = "" Then
            AddTranslatedColumn(Header, HTNames, False)

            boGuid = ""
            ' Without a BO ID column, every row uses one business solution GUID: the default
            ' business object's, or else the container's solution.
            If m_BOIDColumn = "" Then
                If Not m_DefaultBusinessObjectInfo Is Nothing Then
                    boGuid = m_DefaultBusinessObjectInfo.BusinessSolutionGUID
                Else
                    boGuid = Container.BusinessItem.BusinessSolution.GUID
                End If
            End If

            For r As Integer = 0 To m_Table.RowCount - 1
                firstChar = ""
                ' Boolean values become "1" or "0" so they can be combined with the prefix.
                If m_Table.Columns.Column(LastTranslatedIndex).DataType = DataTypeEnum.tBoolean Then
                    If CBool(m_Table.GetValue(r, LastTranslatedIndex)) Then
                        firstChar = "1"
                    Else
                        firstChar = "0"
                    End If
                Else
                    firstChar = CStr(m_Table.GetValue(r, LastTranslatedIndex))
                End If

                ' In true/false picture mode, empty or unparsable values count as "0". For
                ' example, a value read as true becomes "1".
                If Header.m_PictureBehaviour = PictureBehaviour.TrueFalse Then
                    If firstChar = "" Then
                        firstChar = "0"
                    Else
                        Try
                            If TextConverter.ToBoolean(firstChar, False) Then
                                firstChar = "1"
                            Else
                                firstChar = "0"
                            End If
                        Catch
                            firstChar = "0"
                        End Try
                    End If
                End If

                ' With a BO ID column, the GUID comes from each row's business object. If none is
                ' found, the previous row's GUID is kept.
                If Not m_BOIDColumn = "" Then
                    BOInfo = GetBOInfoFromBOID(r, m_BOIDColumn)
                    If Not BOInfo Is Nothing Then
                        boGuid = BOInfo.BusinessSolutionGUID
                    End If
                End If

                str = Header.m_TranslationPrefix
                ' A caption-key placeholder prefix is dropped, so the value is translated without
                ' a prefix.
                If str.StartsWith("[{") AndAlso InStr(str, "[{CaptionKey}]", CompareMethod.Text) > 0 Then
                    str = "" 'This code is not yet in a language table and should not be translated.
                End If

                If Not str = "" AndAlso CBool(Header.m_PictureBehaviour) Then
                    ' In picture mode, prefix plus value is used as an image key when that image
                    ' exists. For example, prefix "Flag_" and value "1" give "Flag_1". Otherwise
                    ' the value is translated.
                    If m_Portal.Images.Exists(str & firstChar) Then
                        firstChar = str & firstChar
                    Else
                        firstChar = m_Portal.Translation.GetFieldTranslation(firstChar, str, boGuid)
                    End If
                Else
                    firstChar = m_Portal.Translation.GetFieldTranslation(firstChar, str, boGuid)
                End If
                m_Table.SetValue(r, Header.m_FieldIndex, firstChar)
            Next
        End If

    End Sub

    Private Sub SetNodes(Optional ByVal OverrideSQLOrder As Boolean = True)
        InitCollapseExand()
        If m_Style = StyleTypes.OLAP Then
            ' OLAP groups rows and columns at the same time, each by its own grouping headers.
            Group(New Grid.TGNodes() {m_RowNodes, m_ColNodes}, New Grid.TGHeaders() {m_RowGCHeaders, m_ColGCHeaders})
        ElseIf m_Style = StyleTypes.Hierarchical Then
            ' Without a parent column, no tree can be computed, so column sorting is just cleared.
            If m_HierarchicalParentColumn = "" Then
                ClearSortColumns(m_ColumnHeaders)
            Else
                If Not m_HierarchicalLocalOrderColumn = "" Then
                    ClearSortColumns(m_ColumnHeaders)
                Else
                    ' The grid is sorted only when there is no local order column and no row
                    ' grouping.
                    If m_RowGCHeaders.Count <= 0 Then SortColumns(False, True)
                End If
                Dim hierarchicalOrderColumn = m_HierarchicalLocalOrderColumn
                If hierarchicalOrderColumn = "" Then
                    hierarchicalOrderColumn = m_HierarchicalBW2OrderColumn
                End If
                ' Level and order columns are recomputed from the parent links. The local order
                ' column takes precedence over the CYRIVO one.
                TableUtilities.UpdateLevelOrder(m_Table,
                                          m_IDColumn,
                                          m_HierarchicalParentColumn,
                                          m_HierarchicalBW2LevelColumn,
                                          hierarchicalOrderColumn,
                                          Not m_HierarchicalLocalOrderColumn = "")
                ' The level and order columns used from now on are the ones just recomputed.
                m_HierarchicalLevelColumn = m_HierarchicalBW2LevelColumn
                m_HierarchicalOrderColumn = hierarchicalOrderColumn
            End If

            GroupHierarchalLevelOrder()
        ElseIf m_Style = StyleTypes.Normal Then
            ' A normal grid sorts first. Without row grouping, each row becomes one node, so
            ' RowCount rows give RowCount linear nodes.
            SortColumns(True, OverrideSQLOrder)

            If m_RowGCHeaders.Count = 0 Then
                m_RowNodes.SetLinear(m_Table.RowCount)
            Else
                ' Before grouping, the headers to aggregate are collected again from those marked
                ' ToCalculate. The count flag is set if any of them calculates a count.
                m_MeasuresHeadersNormal.Clear()
                m_MeasuresCountNormal = False
                For c As Integer = 0 To m_ColumnHeaders.Count - 1
                    With m_ColumnHeaders(c)
                        If .ToCalculate Then
                            m_MeasuresHeadersNormal.Add(m_ColumnHeaders(c))
                            If .m_CalculateCount Then
                                m_MeasuresCountNormal = True
                            End If
                        End If
                    End With
                Next
                ' Normal grouping only groups rows, so column nodes are emptied.
                m_ColNodes.Clear()
                Group(New Grid.TGNodes() {m_RowNodes}, New Grid.TGHeaders() {m_RowGCHeaders})
            End If
        End If

        ResetCollapseExpand()

        InitOlapDatarowFormats()

        SetDimensions()

        ' Last node indices are cached after dimensions are set, once the node trees are final.
        m_LastRowNodeIndex = GetLastNodeIndex(m_RowNodes)
        m_LastColNodeIndex = GetLastNodeIndex(m_ColNodes)

        If m_AutosizeToDefault Then
            SetRowIndentions()
            AutosizeToDefaultWidth()
        End If

    End Sub


End Class
End Namespace
