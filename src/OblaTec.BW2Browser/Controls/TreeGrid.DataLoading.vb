' Builds the grid's SQL statement from its stored clauses and fetches the data for the partial
' TreeGrid class. GetTable chooses one of several sources: the cube path, the business-object
' cache (when IsAbleToLoadFromCache and DoColumnsReferToIDColumn show that only ID columns are
' needed), a data provider, or the database with the text from GetStatement. After a load it sets
' m_IsAbleToReceiveMoreData, trims the extra row, and expands stream columns. InsertByItemID and
' DeleteByRowIndex change m_Table in place. The refresh entry points hand the work to
' RefreshDataInner, while RefreshTranslations redraws the current table without querying it again.
Imports System.Windows.Forms
Imports System.Windows.Forms.CheckState
Imports System.ComponentModel

Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Options
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Cache
Imports OblaTec.BW2Browser.Framework
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Menus
Imports System.IO
Imports OblaTec.BW2Browser.Controls.Grid
Imports System.Globalization
Imports OblaTec.BW2Browser.BO


Namespace Controls

    Partial Public Class TreeGrid
        Inherits OblaTec.BW2Browser.Forms.Control
        Implements OblaTec.BW2Browser.Forms.IScrollable
        Implements OblaTec.BW2Browser.Controls.IFilterable
        Implements OblaTec.BW2Browser.Infos.IUpdatableGridInfo

#Region " Private methods "

        ''' <summary>
        ''' Builds the full SELECT text for the grid, or returns "" when there is nothing to query.
        ''' Every optional argument narrows one step. AdditionalWhere and UseFilterExpression go to
        ''' GetWherePart. AllowEmpty lets the query go ahead with no grid fields. AdditionalFields
        ''' adds to GetFields. ReplaceFields = False keeps the user's column list unchanged.
        ''' </summary>
        Private Function GetStatement(Optional ByVal AdditionalWhere As String = "", _
                                      Optional ByVal AllowEmpty As Boolean = False, _
                                      Optional ByVal AdditionalFields As String() = Nothing, _
                                      Optional ByVal UseFilterExpression As Boolean = True, _
                                      Optional ByVal ReplaceFields As Boolean = True) As String

            ' The stored clauses are trimmed in place, so later "" comparisons and the appended
            ' clause texts are working on normalized member values.
            m_SQL = TrimString(m_SQL)
            m_SQLWhere = TrimString(m_SQLWhere)
            m_SQLGroupBy = TrimString(m_SQLGroupBy)
            m_SQLHaving = TrimString(m_SQLHaving)
            m_SQLOrderBy = TrimString(m_SQLOrderBy)
            m_SQLRestriction = TrimString(m_SQLRestriction)
            m_SQLWhereInvisible = TrimString(m_SQLWhereInvisible)
            AdditionalWhere = TrimString(AdditionalWhere)
            m_SQLDefaultOrderBy = TrimString(m_SQLDefaultOrderBy)

            'Return an empty statement if:
            If IsCubeStatement() Then Return ""

            Dim SQLStatement As String = m_SQL


            ' Substitution tags are resolved before any parsing, so the TOP, column and UNION
            ' checks below see real SQL and not placeholders.
            SQLStatement = ReplaceSQL(SQLStatement, True, Nothing)
            SQLStatement = TrimString(SQLStatement)

            If SQLStatement = "" Then Return ""

            ' Only the Normal style gets a TOP limit. Entering edit mode uses a fixed limit of
            ' 1000, which matches the 1000-row checks in SetIsAbleToReceiveMoreData and
            ' InsertCachedValues.
            Select Case m_Style

                Case StyleTypes.Normal
                    If Container IsNot Nothing AndAlso Container.BusinessItem.EnteringEditmode Then
                        SQLStatement = ReplaceTop(SQLStatement, 1000)
                    Else
                        SQLStatement = ReplaceTop(SQLStatement, TopCount)
                    End If

            End Select

            ' When the columns are kept as written and an edit item exists, the first "distinct"
            ' is removed, but only if the statement also contains "*". The comparison ignores
            ' case.
            If m_EditItem IsNot Nothing AndAlso ReplaceFields = False Then
                If InStr(SQLStatement, "distinct", CompareMethod.Text) > 0 AndAlso InStr(SQLStatement, "*", CompareMethod.Binary) > 0 Then
                    'Remove distinct
                    SQLStatement = Replace(SQLStatement, "distinct", "", 1, 1, CompareMethod.Text)
                End If
            End If

            Dim FieldsList As ArrayList = Nothing
            Dim CurrentWherePart As String
            Dim CurrentGroupByPart As String

            ' Grid fields are injected only when the statement has no UNION outside brackets and
            ' does not read the stream tables. Those statements keep their own column list.
            If ReplaceFields AndAlso TableUtilities.IndexOfWordNotInBrackets(SQLStatement, "union") < 0 AndAlso InStr(SQLStatement.ToLower(CultureInfo.InvariantCulture), "tbw2streams") <= 0 AndAlso InStr(SQLStatement.ToLower(CultureInfo.InvariantCulture), "tbw2itemspropertystreams") <= 0 Then

                'Add necessary fields
                FieldsList = GetFields(AdditionalFields)

                ' With no grid fields the statement is dropped unless the caller passed
                ' AllowEmpty.
                If FieldsList.Count <= 0 AndAlso Not AllowEmpty Then
                    Return ""
                End If

                Dim BeginPos As Integer = 0
                Dim EndPos As Integer = 0

                ' GetColumnPart returns the select-list text and gives back its bounds through
                ' BeginPos and EndPos, which are used below to splice in the new columns.
                Dim ColumnPart As String = TableUtilities.GetColumnPart(SQLStatement, BeginPos, EndPos)

                If ColumnPart <> "" Then
                    Dim AdditionalText As String = ""
                    ' GetDistinctColumns returns the grid fields that are not already in the
                    ' column part, plus any extra text through AdditionalText. Only those fields
                    ' are added, so the existing columns are kept.
                    Dim MoreFields As ArrayList = GetDistinctColumns(ColumnPart, FieldsList, AdditionalText)
                    If MoreFields.Count > 0 Then
                        Dim MoreFieldsStr(MoreFields.Count - 1) As String
                        For i As Integer = 0 To MoreFields.Count - 1
                            MoreFieldsStr(i) = CStr(MoreFields(i))
                        Next i
                        Dim FieldsToInsert As String = Join(MoreFieldsStr, ", ")
                        If AdditionalText <> "" Then
                            FieldsToInsert = FieldsToInsert & ", " & AdditionalText
                        End If
                        ' The text up to and including BeginPos is kept, the missing fields are
                        ' inserted with spaces around them, and the text continues at EndPos. For
                        ' example, with missing fields A and B and extra text C, the inserted text
                        ' is " A, B, C ".
                        SQLStatement = SQLStatement.Substring(0, BeginPos + 1) & " " _
                        & FieldsToInsert & " " & SQLStatement.Substring(EndPos)
                    End If
                End If

            End If

            'Add And Filtered Part if necessary
            CurrentWherePart = GetWherePart(SQLStatement, AdditionalWhere, UseFilterExpression)

            ' The WHERE part from GetWherePart is appended after the whole statement so far, so it
            ' comes before any GROUP BY, HAVING or ORDER BY added below.
            If CurrentWherePart <> "" Then
                SQLStatement = SQLStatement.Trim & " WHERE " & CurrentWherePart.Trim
            End If

            'Use the fields of the grid to construct the group by part (for olap)
            CurrentGroupByPart = ""
            ' An OLAP GROUP BY can only be built when the fields were injected above. If the
            ' fields were left unchanged, only m_SQLGroupBy is used.
            If FieldsList IsNot Nothing Then CurrentGroupByPart = GetOLAPGroupBy(FieldsList)

            If CurrentGroupByPart <> "" Then
                SQLStatement = SQLStatement.Trim & " GROUP BY " & CurrentGroupByPart.Trim
                ' The configured GROUP BY is appended after the OLAP columns with a comma, so both
                ' sets of columns group the result.
                If m_SQLGroupBy.Trim <> "" Then SQLStatement = SQLStatement & ", " & m_SQLGroupBy.Trim
            Else
                If m_SQLGroupBy.Trim <> "" Then SQLStatement = SQLStatement.Trim & " GROUP BY " & m_SQLGroupBy.Trim
            End If

            'Add Having
            If m_SQLHaving <> "" Then SQLStatement = SQLStatement.Trim() & " HAVING " & m_SQLHaving.Trim()
            'Add Order By
            If m_SQLOrderBy <> "" Then
                ' An explicit ORDER BY always wins. The default ORDER BY is added only when the
                ' statement contains no UNION word, since it would otherwise attach to the
                ' combined result.
                SQLStatement = SQLStatement.Trim() & " ORDER BY " & m_SQLOrderBy.Trim()
            ElseIf TableUtilities.IndexOfWord(SQLStatement, "UNION", 0) < 0 Then
                If m_SQLDefaultOrderBy <> "" Then SQLStatement = SQLStatement.Trim() & " ORDER BY " & m_SQLDefaultOrderBy.Trim()
            End If

            'Replace fields in case non necessary columns are added such as ColumnAffectation
            SQLStatement = ReplaceSQL(SQLStatement, True, Nothing)
            ' ReplaceSQL runs a second time so that tags brought in by the injected fields or the
            ' appended clauses are resolved as well.
            SQLStatement = TrimString(SQLStatement)

            Return SQLStatement

        End Function

        ''' <summary>
        ''' Returns the statement with all defaults: the grid's own fields, filter expression and
        ''' TOP limit, and no additional WHERE.
        ''' </summary>
        Public Function GetCurrentSQLStatement() As String
            Return GetStatement()
        End Function

        ''' <summary>
        ''' Decides whether the data source holds more rows than the grid shows. The flag is always
        ''' reset first, so an empty or missing table leaves it False.
        ''' </summary>
        Private Sub SetIsAbleToReceiveMoreData()

            m_IsAbleToReceiveMoreData = False

            If m_Table Is Nothing Then Exit Sub
            If m_Table.RowCount <= 0 Then Exit Sub
            ' In edit mode the limit is the fixed 1000. Otherwise a flag is raised only when the
            ' TOP filter list has a numeric key selected. For example, with key 100 and 101 rows
            ' loaded, the flag becomes True.
            If Container.BusinessItem.EnteringEditmode Then
                If m_Table.RowCount > 1000 Then
                    m_IsAbleToReceiveMoreData = True
                End If
            Else
                If HasTopFiltered() AndAlso IsNumeric(m_FilterTop_List.SelectedItem.Key) Then
                    Dim TopFiltered As Integer = CInt(m_FilterTop_List.SelectedItem.Key)
                    If m_Table.RowCount > TopFiltered Then
                        m_IsAbleToReceiveMoreData = True
                    End If
                End If
            End If

        End Sub

        Public ReadOnly Property IsAbleToReceiveMoreData() As Boolean
            Get
                Return m_IsAbleToReceiveMoreData
            End Get
        End Property

        ''' <summary>
        ''' Shows the load-failure balloon and logs the exception. The returned text always includes
        ''' the exception message, even when the balloon hides it from users who are not solution
        ''' developers.
        ''' </summary>
        Private Function ShowStatementError(ByVal E As Exception) As String
            Dim ErrorMessage As String = Name & " " & GetCaptionByKey("GridCouldNotLoadData")
            Try
                If IsUserSolutionDeveloper Then ' is user Solution Developer ? returns true If the logged user Is the solution developer
                    BalloonBox(ErrorMessage & ": " & E.Message, m_txtTitleBW2StatementError, "msgbox2", Nothing, Nothing)
                Else
                    BalloonBox(ErrorMessage, m_txtTitleBW2StatementError, "msgbox2", Nothing, Nothing)
                End If

                ' If showing the balloon or logging fails, TraceError records the original
                ' exception instead. The method therefore still returns its message.
                m_Portal.Trace.Log(E, Me)
            Catch
                TraceError(E)
            End Try
            Return ErrorMessage & ": " & E.Message
        End Function

        ''' <summary>
        ''' Loads m_Table. OtherStatement, when given, replaces the text from GetStatement. Failures
        ''' rethrow SessionException as it is and wrap other errors in a new Exception. After a load
        ''' error m_Table is an empty Table.
        ''' </summary>
        Private Sub GetTable(Optional ByVal OtherStatement As String = "")
            Dim Statement As String = ""
            Dim ShouldReturn As Boolean = False

            m_IsAbleToReceiveMoreData = False

            ' Cube grids get their data from OpenCube and SetDataFromCache and skip the rest of
            ' the method, including AddSpecificColumns.
            If IsCubeStatement() Then
                OpenCube()
                SetDataFromCube(True)
                ShouldReturn = True
            End If

            If Not ShouldReturn Then
                ' m_LastStatement is cleared up front, so it stays "" unless the database query
                ' below succeeds.
                m_LastStatement = ""

                ' A hierarchical grid with no parent column falls back to the default level and
                ' order column names before the load.
                If m_Style = StyleTypes.Hierarchical AndAlso m_HierarchicalParentColumn = "" Then
                    m_HierarchicalLevelColumn = m_HierarchicalDefaultLevelColumn
                    m_HierarchicalOrderColumn = m_HierarchicalDefaultOrderColumn
                End If

                If OtherStatement <> "" Then
                    Statement = OtherStatement
                Else
                    Statement = GetStatement()
                End If

                ' With nothing to query, the existing table is kept, or an empty one is created.
                ' Column names are then adjusted to whatever the table already holds.
                If Statement = "" Then
                    If m_Table Is Nothing Then
                        m_Table = New Table
                    End If

                    'If the required columns are not after loaded, get another column inside the table.
                    '================================================================================================

                    If m_Table.Columns(m_HierarchicalLevelColumn) = False Then
                        For i As Integer = 0 To m_Table.Columns.Count - 1
                            If m_Table.Columns.Column(i).Name.EndsWith("_level", StringComparison.InvariantCultureIgnoreCase) Then
                                m_HierarchicalLevelColumn = m_Table.Columns.Column(i).Name
                                Exit For
                            End If
                        Next i
                    End If

                    If m_Table.Columns(m_HierarchicalOrderColumn) = False Then
                        For i As Integer = 0 To m_Table.Columns.Count - 1
                            If m_Table.Columns.Column(i).Name.EndsWith("_order", StringComparison.InvariantCultureIgnoreCase) Then
                                m_HierarchicalOrderColumn = m_Table.Columns.Column(i).Name
                                Exit For
                            End If
                        Next i
                    End If

                    If m_Table.Columns(m_IDColumn) = False Then
                        For i As Integer = 0 To m_Table.Columns.Count - 1
                            Dim ColumnName As String = m_Table.Columns.Column(i).Name
                            ' Only names with at most one underscore qualify as a fallback ID. For
                            ' example, "item_id" splits into 2 parts and is accepted, while
                            ' "x_item_id" splits into 3 and is skipped.
                            If Split(ColumnName, "_").Length <= 2 AndAlso ColumnName.EndsWith("_id", StringComparison.InvariantCultureIgnoreCase) Then
                                m_IDColumn = ColumnName
                                Exit For
                            End If
                        Next
                    End If

                Else

                    Dim CacheLoading As Boolean = False
                    ' OLAP grids and grids with m_IgnoreGetDataFromCache set always query the
                    ' source.
                    If m_Style <> StyleTypes.OLAP AndAlso Not m_IgnoreGetDataFromCache Then
                        CacheLoading = IsAbleToLoadFromCache(m_SQL)
                    End If

                    If CacheLoading Then
                        CheckBOInfoIDColumns()
                        ' A cache load that yields Nothing falls through to the normal query
                        ' below.
                        m_Table = GetDataFromCache(m_AddedColumns)
                        If m_Table Is Nothing Then CacheLoading = False
                    End If

                    If Not CacheLoading Then
                        Try
                            If dataProvider IsNot Nothing Then
                                'Use a Data Provider if possible
                                m_Table = dataProvider.GetTable(GetActiveFilters(), TopCount, SearchText)
                            Else
                                'Query The DataBase
                                m_Table = MyBase.GetTable(Statement)

                                'Store SQL Statement
                                Try
                                    ' The statement is stored only after a database load, resolved
                                    ' through the business item. A failure there is ignored and
                                    ' leaves m_LastStatement as "".
                                    m_LastStatement = Container.BusinessItem.ReplaceSQL(Statement, True, Nothing, False)
                                Catch
                                End Try

                            End If

                        Catch E As BW2IOException
                            ' Communication errors get their own caption. The balloon and the log
                            ' entry appear only in an interactive session, but the exception is
                            ' always rethrown.
                            Dim Message As String = GetCaptionByKey("BW2CommunicationError")
                            If m_App.Interactive Then
                                If IsUserSolutionDeveloper Then
                                    Message &= ": " & E.Message
                                End If
                                BalloonBox(Message, m_txtTitleBW2StatementError, "msgbox2", Nothing, Nothing)
                                m_Portal.Trace.Log(E, Me)
                            End If
                            Throw New Exception(Message & ": " & E.Message)

                        Catch E As SessionException
                            ' Session errors go to the caller unchanged so the reconnect handling
                            ' above can recognize them.
                            Throw ' rethrow to redirect to re-connect
                        Catch E As Exception
                            ' An empty table is assigned before rethrowing, so the grid does not
                            ' keep rows from an earlier load.
                            m_Table = New Table
                            Throw New Exception(ShowStatementError(E))
                        End Try

                        'Set m_IsAbleToReceiveMoreData and remove last row
                        SetIsAbleToReceiveMoreData()
                        If m_IsAbleToReceiveMoreData Then
                            m_Table.DeleteRow(m_Table.RowCount - 1)
                        End If
                    End If

                    'Check if the ItemPropertyStreams table has to be extracted
                    '=============================================================================================================================

                    If m_SQL <> "" Then
                        ' Stream columns are extracted when the configured SQL reads the streams
                        ' table or the result holds an ItemPropertyStream_Values column.
                        If InStr(m_SQL.ToLower(CultureInfo.InvariantCulture), "tbw2streams") > 0 OrElse m_Table.Columns("ItemPropertyStream_Values") Then
                            Try
                                Dim NewTable As Table = Nothing

                                If m_StreamPropertyDefinitionSource <> Nothing Then
                                    m_StreamPropertyDefinitionTable = GetStreamPropertyDefinition()
                                    ' ExtractStreamColumns returns a new table that replaces
                                    ' m_Table. The standard toolbar is then reconfigured for the
                                    ' new column set.
                                    NewTable = ExtractStreamColumns(m_Table, m_StreamPropertyDefinitionTable)
                                Else
                                    m_StreamPropertyDefinitionTable = Nothing
                                    NewTable = ExtractStreamColumns(m_Table, Nothing)
                                End If

                                m_Table = NewTable

                                ConfigureStandardToolbar()

                            Catch E As Exception
                                ' If extraction fails, the definition table is released and
                                ' m_Table is made non-null before the error is wrapped and
                                ' rethrown.
                                m_StreamPropertyDefinitionTable = Nothing
                                If m_Table Is Nothing Then
                                    m_Table = New Table
                                End If
                                Throw New Exception(ShowStatementError(E))
                            End Try
                            If m_Table Is Nothing Then
                                m_Table = New Table
                            End If
                        End If
                    End If


                    'must free it after stream value update otherwise it is not updated
                    '============================================================================================================================
                    m_StreamPropertyDefinitionTable = Nothing
                    '============================================================================================================================
                End If


                'Adds or updates the columns needed for specifics types of grids 
                AddSpecificColumns()

            End If

        End Sub

        ''' <summary>
        ''' Combines the filters selected in the toolbar with a saved grid filter named by the
        ''' business item's "Runtime_View_GridFilterId" property. Union drops a DB filter that is
        ''' equal to one already selected.
        ''' </summary>
        Private Function GetActiveFilters() As List(Of OblaTec.BW2Browser.BusinessObjects.SimpleSQLFilter)
            Dim Filters As List(Of SimpleSQLFilter) = FilterToolbar.SelectedFilters

            ' The null-conditional chain yields Nothing when there is no container or business
            ' item, and an If on Nothing takes the False branch.
            If Container?.BusinessItem?.Properties.Exists("Runtime_View_GridFilterId") Then
                Dim GridFilterId As Int64 = Container.BusinessItem.Properties("Runtime_View_GridFilterId").ValueAsInt64
                Dim DBFilter As SimpleSQLFilter = FilterToolbar.GetFilterFromDB(GridFilterId)
                If DBFilter IsNot Nothing Then
                    ' The DB filter is tagged with the selected view ID before merging.
                    DBFilter.ExtKey = Container.BusinessItem.Properties("Runtime_Selected_View_ID").ValueAsString
                    Filters = Filters.Union({DBFilter}).ToList()
                End If
            End If

            Return Filters
        End Function

        ''' <summary>
        ''' Appends rows for one business object's cached IDs at the end of Table. Only the ID
        ''' column and the business-object-ID column are filled; other columns keep their defaults.
        ''' Returns Nothing when the cache gives too few IDs.
        ''' </summary>
        Private Function InsertCachedValues(ByVal BOInfo As BusinessObjectInfo, ByVal Table As Table, ByVal Columns As ArrayList) As Table
            Dim BOID As Int64 = BOInfo.ID

            Dim CachedIDs As Int64() = m_Portal.Cache.GetCachedIDs(BOInfo.ID)
            ' CacheRowsCount holds the upper bound, not the length. Any upper bound of 0 or less
            ' returns Nothing.
            Dim CacheRowsCount As Integer = CachedIDs.GetUpperBound(0)
            If CacheRowsCount <= 0 Then
                Return Nothing
            End If
            ' In edit mode the bound is capped at 1000, so the inclusive loop below adds 1001
            ' rows.
            If Container.BusinessItem.EnteringEditmode AndAlso CacheRowsCount > 1000 Then
                CacheRowsCount = 1000
            End If

            'Takes (CacheRowsCount + 1) rows
            Dim TableRowIndex As Integer = Table.RowCount
            ' Rows are added from the current row count onward. Calling this once per group member
            ' therefore stacks the members' IDs one after another. For example, 5 IDs give an
            ' upper bound of 4 and add 5 rows.
            Table.Rows.Add(CacheRowsCount + 1)

            For RowIndex As Integer = 0 To CacheRowsCount
                For ColIndex As Integer = 0 To Columns.Count - 1
                    Dim CurrentColumnName As String = CStr(Columns(ColIndex))
                    CurrentColumnName = CurrentColumnName.Trim()
                    If CurrentColumnName = m_IDColumn Then
                        Table.SetValue(TableRowIndex, CurrentColumnName, CachedIDs(RowIndex))
                    ElseIf CurrentColumnName = m_BOIDColumn Then
                        Table.SetValue(TableRowIndex, CurrentColumnName, BOID)
                    End If
                Next
                TableRowIndex += 1
            Next

            Return Table
        End Function

        ''' <summary>
        ''' Builds a table with one column per requested field name and fills it from the cache. A
        ''' single business object is handled directly; a group is handled member by member. Any
        ''' other info type leaves the function without a Return, so it yields Nothing.
        ''' </summary>
        Private Function GetDataFromCache(ByVal Columns As ArrayList) As Table

            'Returns Nothing if no data is available in cache
            '==============================================================================================================

            If Columns.Count <= 0 Then Return Nothing
            If DefaultBusinessObjectInfo Is Nothing Then Return Nothing
            Dim Table As New Table

            'Initializes Columns
            '==============================================================================================================

            For ColIndex As Integer = 0 To Columns.Count - 1
                Dim CurrentColumnName As String = CStr(Columns(ColIndex)).Trim()
                Table.Columns.Add(CurrentColumnName, 0)
            Next

            'Sets values in Table
            '==============================================================================================================

            If TypeOf DefaultBusinessObjectInfo Is BusinessObjectInfo Then
                Dim BOInfo As BusinessObjectInfo = CType(DefaultBusinessObjectInfo, BusinessObjectInfo)
                Return InsertCachedValues(BOInfo, Table, Columns)
            ElseIf TypeOf DefaultBusinessObjectInfo Is BusinessObjectGroupInfo Then
                ' MembersID is a comma-separated list of business-object IDs. The upper-bound
                ' check means the group must list at least two members.
                Dim BOIDs() As String = Split(CType(DefaultBusinessObjectInfo, BusinessObjectGroupInfo).MembersID, ",")
                If BOIDs.GetUpperBound(0) > 0 Then
                    For BOIndex As Integer = 0 To BOIDs.GetUpperBound(0)
                        Dim BOInfoCurrent As BusinessObjectInfo = m_Portal.ConfigurationInfo.BusinessObjectInfos(CLng(BOIDs(BOIndex)))
                        ' If any member's cache gives no rows, the whole cache load fails and
                        ' GetTable queries the source instead.
                        If InsertCachedValues(BOInfoCurrent, Table, Columns) Is Nothing Then Return Nothing
                    Next
                    Return Table
                Else
                    Return Nothing
                End If
            End If

        End Function

        ''' <summary>
        ''' Compares a cached filter with the grid's WHERE text. Case, line breaks and all spaces
        ''' are ignored, so "A = 1" matches "a=1". Null is treated as "". When the texts differ, the
        ''' function ends without a Return and yields False.
        ''' </summary>
        Private Function IsCacheFilterEqual(ByVal CacheFilter As String, ByVal SQLWhere As String) As Boolean
            'Compare statements
            If CacheFilter Is Nothing Then CacheFilter = ""
            If SQLWhere Is Nothing Then SQLWhere = ""
            Dim CacheFilterStripped As String = String.Copy(CacheFilter.ToLower(CultureInfo.InvariantCulture).Trim())
            CacheFilterStripped = Replace(CacheFilterStripped, vbLf, "") & ""
            CacheFilterStripped = Replace(CacheFilterStripped, vbCr, "") & ""
            CacheFilterStripped = Replace(CacheFilterStripped, "  ", "") & ""
            CacheFilterStripped = Replace(CacheFilterStripped, " ", "")
            If CacheFilterStripped Is Nothing Then CacheFilterStripped = ""
            Dim SQLWhereStripped As String = String.Copy(SQLWhere.ToLower(CultureInfo.InvariantCulture).Trim())
            SQLWhereStripped = Replace(SQLWhereStripped, vbLf, "") & ""
            SQLWhereStripped = Replace(SQLWhereStripped, vbCr, "") & ""
            SQLWhereStripped = Replace(SQLWhereStripped, "  ", "") & ""
            SQLWhereStripped = Replace(SQLWhereStripped, " ", "") & ""
            If CacheFilterStripped = SQLWhereStripped Then
                Return True
            End If

        End Function

        ''' <summary>
        ''' Decides whether the grid can be filled from the business-object cache. The grid needs an
        ''' ID column, the default business object used as a restriction, no active filter, and
        ''' select columns that are only the ID or business-object-ID columns. The cached properties
        ''' and cache filter must also fit.
        ''' </summary>
        Private Function IsAbleToLoadFromCache(ByVal OriginSQLStatement As String) As Boolean

            Dim GridNeedsThisID As Boolean

            If m_IDColumn = "" Then Return False
            If m_DefaultAsRestriction = False Then Return False
            If DefaultBusinessObjectInfo Is Nothing Then Return False

            'Replaces substitution tags ex: <Table:TableName> by their values and trims
            OriginSQLStatement = ReplaceSQL(OriginSQLStatement, True, Nothing)

            Dim OriginSQLColumns As ArrayList = GetOriginFields(OriginSQLStatement)

            If OriginSQLColumns Is Nothing Then
                Return False
            End If

            GridNeedsThisID = True

            ' A "*" column or any column other than the two ID columns means the select needs data
            ' the cache does not hold.
            For ColIndex As Integer = 0 To OriginSQLColumns.Count - 1
                Dim ColumnText As String = CStr(OriginSQLColumns(ColIndex)).Trim()
                If ColumnText.IndexOf("*") <> -1 Then
                    GridNeedsThisID = False
                    Exit For
                End If
                If String.Compare(ColumnText, m_IDColumn, True) <> 0 AndAlso _
                    String.Compare(ColumnText, m_BOIDColumn, True) <> 0 Then
                    GridNeedsThisID = False
                    Exit For
                End If
            Next

            Dim NoFilter As Boolean = Not IsFiltered

            Dim NeedsColumns As Boolean
            ' The field list is computed once and kept in m_AddedColumns. GetTable later passes
            ' that same list to GetDataFromCache.
            If m_AddedColumns Is Nothing Then
                m_AddedColumns = GetFields()
            End If
            NeedsColumns = DoColumnsReferToIDColumn(m_AddedColumns, m_IDColumn)

            If GridNeedsThisID Then
                If NoFilter Then
                    If NeedsColumns Then
                        If TypeOf DefaultBusinessObjectInfo Is BusinessObjectInfo Then
                            Dim BOInfo As BusinessObjectInfo = CType(DefaultBusinessObjectInfo, BusinessObjectInfo)
                            ' The cached property array must have an upper bound above 0. The
                            ' cache filter must then match m_SQLWhere.
                            If BOInfo.m_CachedProperties.GetUpperBound(0) > 0 Then
                                If IsCacheFilterEqual(BOInfo.m_CacheFilter, m_SQLWhere) Then
                                    Return True
                                End If
                            End If
                        ElseIf TypeOf DefaultBusinessObjectInfo Is BusinessObjectGroupInfo Then
                            Dim BOIDs() As String = Split(CType(DefaultBusinessObjectInfo, BusinessObjectGroupInfo).MembersID, ",")
                            ' For a group, the first member whose cache qualifies is enough to
                            ' return True.
                            For BOIndex As Integer = 0 To BOIDs.GetUpperBound(0)
                                Dim BOInfoCurrent As BusinessObjectInfo = m_Portal.ConfigurationInfo.BusinessObjectInfos(CLng(BOIDs(BOIndex)))
                                If BOInfoCurrent.m_CachedProperties.GetUpperBound(0) > 0 Then
                                    If IsCacheFilterEqual(BOInfoCurrent.m_CacheFilter, m_SQLWhere) Then
                                        Return True
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            End If

            Return False

        End Function

        ''' <summary>
        ''' True only when every header in the collection passes IsCacheColumn.
        ''' </summary>
        Private Function AreCacheColumns(ByVal Headers As TGHeaders, ByVal Columns As ArrayList, ByVal IDColumn As String) As Boolean
            For HeaderIndex As Integer = 0 To Headers.Count - 1
                If Not IsCacheColumn(Headers(HeaderIndex), Columns, IDColumn) Then
                    Return False
                End If
            Next
            Return True
        End Function

        ''' <summary>
        ''' A header blocks the cache when it is not internal, its field is in the column list, and
        ''' it is either not the ID column (a case-sensitive compare) or has a translated name.
        ''' Headers whose field is not listed pass.
        ''' </summary>
        Private Function IsCacheColumn(ByVal Header As TGHeaders.TGHeader, ByVal Columns As ArrayList, ByVal IDColumn As String) As Boolean

            If Not IsInternalColumn(Header.FieldName) Then
                If Columns.Contains(Header.FieldName) Then
                    If String.Compare(IDColumn, Header.FieldName) <> 0 OrElse Header.m_TranslatedName <> "" Then
                        Return False
                    End If
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' Checks that every header group and rule the grid uses references no listed column except
        ''' the untranslated ID column. The non-OLAP and OLAP styles check different header sets.
        ''' </summary>
        Private Function DoColumnsReferToIDColumn(ByVal Columns As ArrayList, ByVal IDColumn As String) As Boolean

            'Tests the Rows Headers
            '==============================================================================================================
            If Not AreCacheColumns(m_RowGCHeaders, Columns, IDColumn) Then Return False

            'Tests the Pool Headers
            '==============================================================================================================
            If Not AreCacheColumns(m_PoolHeaders, Columns, IDColumn) Then Return False

            'Tests the Hidden Headers
            '==============================================================================================================
            If Not AreCacheColumns(m_HiddenHeaders, Columns, IDColumn) Then Return False

            If m_Style <> StyleTypes.OLAP Then

                'Test the Header columns
                '==============================================================================================================
                If Not AreCacheColumns(m_ColumnHeaders, Columns, IDColumn) Then Return False

                ' Rule headers count too, because a rule on another column would need data the
                ' cache does not hold.
                If m_Rules IsNot Nothing Then
                    For RulesIndex As Integer = 0 To m_Rules.Count - 1
                        Dim Header As TGHeaders.TGHeader = m_Rules(RulesIndex).Header
                        If Header IsNot Nothing Then
                            If Not IsCacheColumn(Header, Columns, IDColumn) Then Return False
                        End If
                    Next
                End If

            Else

                'Test OLAP Columns Header
                '==============================================================================================================

                If Not AreCacheColumns(m_ColGCHeaders, Columns, IDColumn) Then Return False

                'Test OLAP Columns Header
                '==============================================================================================================

                For HeaderIndex As Integer = 0 To m_MeasuresHeaders.Count - 1
                    Dim Header As TGHeaders.TGHeader = m_MeasuresHeaders(HeaderIndex)
                    ' Measures are matched against the list by their exact aggregate text, such as
                    ' "Count(Name) AS Name". A count measure passes only when it is the
                    ' untranslated ID column.
                    If IsCountMeasure(Header) Then
                        Dim Measure As String = "Count(" & Header.FieldName & ") AS " & Header.FieldName
                        If Columns.Contains(Measure) Then
                            If String.Compare(IDColumn, Header.FieldName) <> 0 OrElse Header.m_TranslatedName <> "" Then
                                Return False
                            End If
                        End If
                    Else
                        Dim Measure As String = "Sum(" & Header.FieldName & ") AS " & Header.FieldName
                        If Columns.Contains(Measure) Then
                            ' A sum measure fails when it is the ID column or has no translated
                            ' name.
                            If (String.Compare(IDColumn, Header.FieldName) = 0) OrElse (Header.m_TranslatedName = "") Then
                                Return False
                            End If
                        End If
                    End If
                Next

                'Tests if the universal total count is present as soon as m_MeasuresHeaders.Count > 0
                If m_MeasuresHeaders.Count > 0 Then
                    ' When there are measures, a listed total-count column rules out the cache.
                    Dim TotalItemCount As String = "Count(*) AS OLAPTotalCount"
                    If Columns.Contains(TotalItemCount) Then
                        Return False
                    End If
                End If

            End If

            Return True

        End Function

        ''' <summary>
        ''' Appends one row to m_Table and copies the values of row RowIndex in Table, for each
        ''' column name that both tables have. Columns missing from m_Table are skipped.
        ''' </summary>
        Private Sub InsertByItemID(ByVal ItemID As Int64, ByVal Table As Table, ByVal RowIndex As Integer)

            Dim t_Columns As OblaTec.BW2Browser.Tools.Columns = Table.Columns

            Dim RowToAdd As Integer = m_Table.RowCount
            m_Table.Rows.Add(1)
            ' The flag is recomputed right after the row is added, because the new row count can
            ' cross the 1000-row or top-filter limit.
            SetIsAbleToReceiveMoreData()

            For ColIndex As Integer = 0 To t_Columns.Count - 1
                Dim ColumnName As String = t_Columns.Column(ColIndex).Name
                If ColumnName Is Nothing Then ColumnName = ""
                If m_Table.Columns(ColumnName) Then
                    m_Table.SetValue(RowToAdd, ColumnName, Table.GetValue(RowIndex, ColumnName))
                End If
            Next
            ' When reading marks items, the new row is updated for ItemID.
            If m_MarkItemAsRead Then
                UpdateItemRead(ItemID, RowToAdd)
            End If

        End Sub

        ''' <summary>
        ''' Removes rows by ID: either every ID in ListIDs, read as CollectInfo entries, or ItemID
        ''' alone. Returns True when a row was removed, except that invalidateDataOnRefresh turns a
        ''' removal into InvalidateData and a False result.
        ''' </summary>
        Private Function DeleteByRowIndex(ByVal ItemID As Int64, ByVal ListIDs As ArrayList, ByVal invalidateDataOnRefresh As Boolean) As Boolean
            'deletes it from the table
            '=============================================================================
            Dim Refreshed As Boolean = False

            If ListIDs IsNot Nothing Then
                Dim PreservePosition As Boolean = False
                For i As Integer = 0 To ListIDs.Count - 1
                    Dim CurCollectInfo As CollectInfo = CType(ListIDs(i), CollectInfo)
                    Dim CurID As Int64 = CurCollectInfo.ItemID
                    Dim RowIndex As Integer = m_Table.GetRowIndex(CurID, m_IDColumn)
                    If RowIndex >= 0 AndAlso RowIndex < m_Table.RowCount Then
                        ' PreservePosition is overwritten on each match, so only the last removed
                        ' ID decides whether the current row moves back to ItemID. An ItemID of 0
                        ' never restores the position.
                        PreservePosition = (CurID <> ItemID AndAlso Not ItemID = 0)
                        ' m_SelectLastRow records whether the removed row was the last one, so the
                        ' selection can move to the new last row.
                        m_SelectLastRow = RowIndex = m_Table.RowCount - 1
                        m_Table.DeleteRow(RowIndex)
                        Refreshed = True
                    End If
                Next
                If PreservePosition Then
                    m_Table.CurrentRowIndex = m_Table.GetRowIndex(ItemID, m_IDColumn)
                End If
            Else
                Dim RowIndex As Integer = m_Table.GetRowIndex(ItemID, m_IDColumn)
                If RowIndex >= 0 AndAlso RowIndex < m_Table.RowCount Then
                    m_SelectLastRow = RowIndex = m_Table.RowCount - 1

                    ' The next ID is remembered before the delete, while the row still exists, and
                    ' is selected after it.
                    RememberNextID(RowIndex)
                    m_Table.DeleteRow(RowIndex)
                    SelectNextID()
                    Refreshed = True
                End If
            End If

            If Refreshed AndAlso invalidateDataOnRefresh Then
                InvalidateData()
                Return False
            End If

            Return Refreshed
        End Function

#End Region


        ''' <summary>
        ''' Refreshes the grid unless the host is setting the layout. It is the only entry point
        ''' here that passes True as the second argument of RefreshDataInner.
        ''' </summary>
        Public Overrides Sub OnRefreshData()

            If Not IsHostSettingLayout Then
                RefreshDataInner(False, True)
            End If

        End Sub

        ''' <summary>
        ''' Same inner refresh as OnRefreshData with both arguments False, and with no layout check.
        ''' </summary>
        Public Sub RefreshDataRaw()

            RefreshDataInner(False, False)

        End Sub

        ''' <summary>
        ''' Passes True as the first argument of RefreshDataInner and False as the second.
        ''' </summary>
        Public Sub RefreshDataLocal()

            RefreshDataInner(True, False)

        End Sub

        ''' <summary>
        ''' Redraws the grid around the current m_Table without calling GetTable. The only data step
        ''' is whatever handlers of RaiseRefreshingData do.
        ''' </summary>
        Private Sub RefreshTranslations()
            If m_App Is Nothing Then
                Return
            End If

            ' Returns when the form reports InvokeRequired, so the redraw runs only on the thread
            ' that owns the form. Without a box or a form, the value defaults to False.
            If (Container.Box?.FindForm()?.InvokeRequired).GetValueOrDefault() Then Return

            Try
                m_App.Hourglass()

                'Preserve Currently Selected Rows
                RememberSelectedIDs()

                ' The current IDs are captured before the nodes are rebuilt, so SelectCurrentRow
                ' can restore the selection afterward.
                Dim IDs As CurrentIDs = GetCurrentIDs()

                'Reload the Data
                If RaiseRefreshingData(m_Table, False) Then
                    ' When the refreshing event reports a change, the more-data flag and the
                    ' specific columns are recomputed for the table that now exists.
                    SetIsAbleToReceiveMoreData()
                    AddSpecificColumns()

                End If

                'refresh groups category and style
                SetFieldIndices(False)
                ' Field indices must be set before the nodes are rebuilt, which depends on them.
                SetNodes(True)

                SelectCurrentRow(IDs)

                RaiseEvent DataRefreshed(Me)

                ' The size is applied again and the standard toolbar repainted after the nodes
                ' change.
                OnResize(Position, Size)
                Refresh()
                m_TB_Standard.Refresh()

            Finally
                ' Finally ensures the hourglass is always ended, even when a step above throws.
                m_App.EndHourglass()
            End Try

        End Sub

    End Class


End Namespace
