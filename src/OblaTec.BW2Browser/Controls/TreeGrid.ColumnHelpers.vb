' Supports the tree grid's column and query handling. It derives the automatic ID, BOID and node
' column names from the configured tables and the current SQL, rewrites the TOP count, and builds
' the WHERE clause that joins the user, hidden, restriction and filter conditions. Headers live in
' several lists: column, pool, row group and hidden, plus column group and measures in OLAP style.
' AddColumn places a header in one list, the visibility setters move it between lists, and the
' lookup searches them in a fixed order. Asynchronous table results are merged into m_Table by
' item ID, and each handler then detaches itself from its consumer.
#Region "Imports"

Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Controls.Grid.TGHeaders

Imports System.Globalization
Imports OblaTec.BW2Browser.FileEntryAttributes
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Global

#End Region

Namespace Controls

    Partial Public Class TreeGrid
        Inherits OblaTec.BW2Browser.Forms.Control
        Implements OblaTec.BW2Browser.Forms.IScrollable
        Implements BW2Browser.Controls.IFilterable
        Implements BW2Browser.Infos.IUpdatableGridInfo

#Region "Declarations . Properties - Accessors . Gets"

        ''' <summary>
        ''' Returns a name only when the SQL contains " * " and a default business object is set.
        ''' The first table in its ";"-separated list whose name occurs anywhere in the SQL,
        ''' ignoring case, gives its prefix plus "ID". For example, with tables "A;B" and SQL
        ''' "select * from B", B's prefix plus "ID" is returned. This is a substring match, so list
        ''' order decides when several names occur.
        ''' </summary>
        Private Function GetAutoIDColumn() As String
            If InStr(m_SQL, " * ") > 0 AndAlso Not DefaultBusinessObjectInfo Is Nothing Then
                Dim parts() As String = DefaultBusinessObjectInfo.Tables.Split(";".ToCharArray)
                For i As Integer = 0 To parts.GetUpperBound(0)
                    If InStr(m_SQL.ToLower(CultureInfo.InvariantCulture), parts(i).ToLower(CultureInfo.InvariantCulture)) > 0 Then
                        Return m_Portal.ConfigurationInfo.GetTableInfo(parts(i)).Prefix & "ID"
                    End If
                Next i
            End If
            ' Also reached when no listed table appears in the SQL.
            Return ""
        End Function

        ''' <summary>
        ''' Same table matching as GetAutoIDColumn, but the returned name ends in "BOID".
        ''' </summary>
        Private Function GetAutoBOIDColumn() As String
            If InStr(m_SQL, " * ") > 0 AndAlso Not DefaultBusinessObjectInfo Is Nothing Then
                Dim parts() As String = DefaultBusinessObjectInfo.Tables.Split(";".ToCharArray)
                For i As Integer = 0 To parts.GetUpperBound(0)
                    If InStr(m_SQL.ToLower(CultureInfo.InvariantCulture), parts(i).ToLower(CultureInfo.InvariantCulture)) > 0 Then
                        Return m_Portal.ConfigurationInfo.GetTableInfo(parts(i)).Prefix & "BOID"
                    End If
                Next i
            End If
            Return ""
        End Function


#End Region

#Region "Declarations . Methods - Helpers"

        ''' <summary>
        ''' The column group and measures lists are cleared only in OLAP style; in other styles they
        ''' are left as they are.
        ''' </summary>
        Friend Sub ClearColumns()
            m_ColumnHeaders.Clear()
            m_PoolHeaders.Clear()
            m_RowGCHeaders.Clear()
            m_HiddenHeaders.Clear()
            If m_Style = StyleTypes.OLAP Then
                m_ColGCHeaders.Clear()
                m_MeasuresHeaders.Clear()
            End If
        End Sub

        ''' <summary>
        ''' Hidden takes precedence over Visible, so Hidden=True always goes to the hidden list,
        ''' whatever Visible says. Visible=False with Hidden=False puts the header in the pool of
        ''' columns the user can show later.
        ''' </summary>
        Friend Function AddColumn(Fieldname As String, Width As Integer, Optional Visible As Boolean = True,
            Optional Hidden As Boolean = False) As TGHeader

            ' The field must already exist in m_Table, because its index and data type are copied
            ' from there below.
            If Not (m_Table.Columns(Fieldname)) Then
                Throw New Exception("Fieldname doesn't exist !")
            End If
            Dim Column As TGHeader = Nothing
            If Hidden Then
                Column = New TGHeader(m_HiddenHeaders)
                ' Hidden headers are flagged to still fetch data, even though they are never
                ' displayed.
                Column.IsGetData = True
            ElseIf Visible Then
                Column = New TGHeader(m_ColumnHeaders)
            Else
                Column = New TGHeader(m_PoolHeaders)
            End If

            ' Field index and data type are cached on the header from the table column, so the
            ' header follows the table's current column layout.
            Column.FieldName = Fieldname
            Column.m_FieldIndex = m_Table.Columns.Column(Fieldname).Index
            Column.m_DataType = m_Table.Columns.Column(Fieldname).DataType

            Column.SetWidth(Width)

            ' The list chosen here must match the list passed to the constructor above; keep both
            ' branches in step when adding cases.
            If Hidden Then
                m_HiddenHeaders.Add(Column)
            ElseIf Visible Then
                m_ColumnHeaders.Add(Column)
            Else
                m_PoolHeaders.Add(Column)
            End If

            Return Column
        End Function

        ''' <summary>
        ''' Both a Nothing result and any exception from the configuration lookup become "", so
        ''' callers only need to test for an empty string.
        ''' </summary>
        Private Function GetTableName(ByVal ColumnName As String) As String
            Try
                Return If(m_Portal.ConfigurationInfo.GetTableByColumn(ColumnName), "")
            Catch
                Return ""
            End Try
        End Function

        Private Function GetIDColumn(ByVal TableName As String) As String
            Try
                ' Any failure, such as an unknown table name, yields "" rather than an exception.
                Return m_Portal.ConfigurationInfo.GetTableInfo(TableName).IDColumn
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ' Ajouter des colonnes à la SQL automatique
        Private Sub AddSpecificColumns()
            ' Hierarchical style needs an extra string column for the code. The has-children
            ' boolean is added only when a parent column is configured. Existing columns are never
            ' re-added.
            If m_Style = StyleTypes.Hierarchical Then
                'Colonne de connaissance des codes BWT
                If Not m_Table.Columns(m_HierarchicalBW2CodeColumn) Then
                    m_Table.Columns.Add(m_HierarchicalBW2CodeColumn, BW2Global.DataTypeEnum.tString)
                End If
                'Colonne si l'élément a des enfants
                If Not (m_HierarchicalParentColumn = "") AndAlso Not (m_Table.Columns(m_HierarchicalBW2HasChildrenColumn)) Then
                    m_Table.Columns.Add(m_HierarchicalBW2HasChildrenColumn, BW2Global.DataTypeEnum.tBoolean)
                End If
            End If


            If Me.m_MarkItemAsRead Then
                ' Adds the read-state column or data used by the mark-as-read feature.
                Me.AddItemRead(Nothing)

            End If

            If m_ShowItemLocked Then
                ' The lock column must exist before SetItemLockedValuesIntoTable fills it, so this
                ' order matters.
                If Not m_Table.Columns(m_ItemLockedColumnName) Then
                    m_Table.Columns.Add(m_ItemLockedColumnName, DataTypeEnum.tBoolean)
                End If
                SetItemLockedValuesIntoTable()

            End If
        End Sub

        ''' <summary>
        ''' True for the internal read column and for every configured hierarchical or lock helper
        ''' column. The input is trimmed and compared without case. The configured names are only
        ''' lowercased, not trimmed.
        ''' </summary>
        Friend Function IsGridSpecificColumn(ByVal ColumnName As String) As Boolean
            If IsInternalColumn(ColumnName) Then
                Return True
            End If
            Dim LowerColumnName As String = ColumnName.ToLower(CultureInfo.InvariantCulture).Trim()
            ' This also recognises the level, order, parent path and row-selectable columns, which
            ' AddSpecificColumns does not create.
            If LowerColumnName = m_ItemLockedColumnName.ToLower(CultureInfo.InvariantCulture) _
                OrElse LowerColumnName = m_HierarchicalBW2CodeColumn.ToLower(CultureInfo.InvariantCulture) _
                OrElse LowerColumnName = m_HierarchicalBW2HasChildrenColumn.ToLower(CultureInfo.InvariantCulture) _
                OrElse LowerColumnName = m_HierarchicalBW2LevelColumn.ToLower(CultureInfo.InvariantCulture) _
                OrElse LowerColumnName = m_HierarchicalBW2OrderColumn.ToLower(CultureInfo.InvariantCulture) _
                OrElse LowerColumnName = m_HierarchicalParentPathColumn.ToLower(CultureInfo.InvariantCulture) _
                OrElse LowerColumnName = m_HierarchicalRowSelectableColumn.ToLower(CultureInfo.InvariantCulture) Then
                Return True
            End If
            Return False
        End Function

        Private Function IsInternalColumn(ByVal ColumnName As String) As Boolean
            ' Only the mark-as-read column counts as internal; the comparison ignores case and
            ' surrounding spaces in the input.
            If ColumnName.ToLower(CultureInfo.InvariantCulture).Trim() = m_MarkItemAsReadColumnName.ToLower(CultureInfo.InvariantCulture) Then
                Return True
            End If
            Return False
        End Function

#End Region
#Region "Declarations . Methods - Helpers - Headers"

        ''' <summary>
        ''' A Nothing argument becomes "" and everything is compared in lower case. A value
        ''' containing a backslash is matched against each header's Translation; any other value is
        ''' matched against FieldName. Nothing values on headers compare as "".
        ''' </summary>
        Private Function GetHeaderByNameOrTranslation(ColumnNameOrTranslation As String) As TGHeader
            'Params
            ColumnNameOrTranslation = If(ColumnNameOrTranslation, "")
            ColumnNameOrTranslation = ColumnNameOrTranslation.ToLower(CultureInfo.InvariantCulture)
            ' For example, a value like "x\y" is looked up as a translation, while "title" is
            ' looked up as a field name.
            Dim IsTranslation As Boolean = InStr(ColumnNameOrTranslation, "\") > 0
            'Get header
            ' ... Visible
            For Index As Integer = 0 To m_PoolHeaders.Count - 1
                If IsTranslation Then
                    If If(m_PoolHeaders(Index).Translation, "").ToLower(CultureInfo.InvariantCulture) = ColumnNameOrTranslation Then
                        Return m_PoolHeaders(Index)
                    End If
                Else
                    If If(m_PoolHeaders(Index).FieldName, "").ToLower(CultureInfo.InvariantCulture) = ColumnNameOrTranslation Then
                        Return m_PoolHeaders(Index)
                    End If
                End If
            Next
            ' Search order is pool, row group, hidden, then the OLAP or normal visible lists. The
            ' first match wins, so a name present in two lists resolves to the earlier one.
            For Index As Integer = 0 To m_RowGCHeaders.Count - 1
                If IsTranslation Then
                    If If(m_RowGCHeaders(Index).Translation, "").ToLower(CultureInfo.InvariantCulture) = ColumnNameOrTranslation Then
                        Return m_RowGCHeaders(Index)
                    End If
                Else
                    If If(m_RowGCHeaders(Index).FieldName, "").ToLower(CultureInfo.InvariantCulture) = ColumnNameOrTranslation Then
                        Return m_RowGCHeaders(Index)
                    End If
                End If
            Next
            ' ... Hidden
            For Index As Integer = 0 To m_HiddenHeaders.Count - 1
                If IsTranslation Then
                    If If(m_HiddenHeaders(Index).Translation, "").ToLower(CultureInfo.InvariantCulture) = ColumnNameOrTranslation Then
                        Return m_HiddenHeaders(Index)
                    End If
                Else
                    If If(m_HiddenHeaders(Index).FieldName, "").ToLower(CultureInfo.InvariantCulture) = ColumnNameOrTranslation Then
                        Return m_HiddenHeaders(Index)
                    End If
                End If
            Next
            ' ... Visible
            If m_Style = StyleTypes.OLAP Then
                ' In OLAP style the column group headers and measures are searched instead of
                ' m_ColumnHeaders.
                For Index As Integer = 0 To m_ColGCHeaders.Count - 1
                    If IsTranslation Then
                        If If(m_ColGCHeaders(Index).Translation, "").ToLower(CultureInfo.InvariantCulture) = ColumnNameOrTranslation Then
                            Return m_ColGCHeaders(Index)
                        End If
                    Else
                        If If(m_ColGCHeaders(Index).FieldName, "").ToLower(CultureInfo.InvariantCulture) = ColumnNameOrTranslation Then
                            Return m_ColGCHeaders(Index)
                        End If
                    End If
                Next
                For Index As Integer = 0 To m_MeasuresHeaders.Count - 1
                    If IsTranslation Then
                        If If(m_MeasuresHeaders(Index).Translation, "").ToLower(CultureInfo.InvariantCulture) = ColumnNameOrTranslation Then
                            Return m_MeasuresHeaders(Index)
                        End If
                    Else
                        If If(m_MeasuresHeaders(Index).FieldName, "").ToLower(CultureInfo.InvariantCulture) = ColumnNameOrTranslation Then
                            Return m_MeasuresHeaders(Index)
                        End If
                    End If
                Next
            Else
                For Index As Integer = 0 To m_ColumnHeaders.Count - 1
                    If IsTranslation Then
                        If If(m_ColumnHeaders(Index).Translation, "").ToLower(CultureInfo.InvariantCulture) = ColumnNameOrTranslation Then
                            Return m_ColumnHeaders(Index)
                        End If
                    Else
                        If If(m_ColumnHeaders(Index).FieldName, "").ToLower(CultureInfo.InvariantCulture) = ColumnNameOrTranslation Then
                            Return m_ColumnHeaders(Index)
                        End If
                    End If
                Next
            End If
            ' No header in any list matched.
            Return Nothing

        End Function

        ''' <summary>
        ''' Moves a header between the visible column list and the pool. Hidden headers are never
        ''' moved. A header already in the target list is left alone, so no refresh happens for it.
        ''' </summary>
        Private Sub SetColumnVisibilityForUser(ByVal Column As TGHeader, ByVal Visible As Boolean)
            If Column Is Nothing OrElse Column.m_Headers Is m_HiddenHeaders Then Exit Sub
            If Visible AndAlso Column.m_Headers Is m_ColumnHeaders Then Exit Sub
            If Not Visible AndAlso Column.m_Headers Is m_PoolHeaders Then Exit Sub
            ' Removes the header from whichever list currently owns it before adding it to the
            ' target list, so it never sits in two lists.
            Column.m_Headers.Remove(Column)
            If Visible Then
                m_ColumnHeaders.Add(Column)
            Else
                m_PoolHeaders.Add(Column)
            End If
            ' Refreshes the grid for the changed field after every actual move.
            Me.RefreshColumnChange(Column.FieldName)
        End Sub

        ''' <summary>
        ''' Unlike the user variant, this always removes and re-adds the header, so it moves to the
        ''' end of the target list even when it is already there. Visible=True puts it in
        ''' m_HiddenHeaders; False puts it in the pool.
        ''' </summary>
        Private Sub SetColumnVisibilityForLayout(ByVal Column As TGHeader, ByVal Visible As Boolean)
            If Column Is Nothing Then Exit Sub
            Column.m_Headers.Remove(Column)
            If Visible Then
                m_HiddenHeaders.Add(Column)
            Else
                m_PoolHeaders.Add(Column)
            End If
            Me.RefreshColumnChange(Column.FieldName)
        End Sub

#End Region

#Region "Declarations . Methods - Helpers Other"
        ''' <summary>
        ''' Returns Nothing when the column name is empty, there is no table, or the table lacks the
        ''' column. Otherwise the cell is converted to Long and resolved by the overload below.
        ''' </summary>
        Private Function GetBOInfoFromBOID(ByVal RowIndex As Integer, ByVal Column As String) As BusinessObjectInfo
            Dim BO As BusinessObjectInfo = Nothing

            If Not Column = "" AndAlso Not m_Table Is Nothing AndAlso m_Table.Columns(Column) Then

                BO = GetBOInfoFromBOID(CType(m_Table.GetValue(RowIndex, Column), Long))

            End If
            Return BO
        End Function

        Private Function GetBOInfoFromBOID(ByVal BOID As Long) As BusinessObjectInfo

            ' A BOID of 0, or one unknown to the configuration, gives Nothing instead of an error.
            If Not BOID = 0 AndAlso m_Portal.ConfigurationInfo.BusinessObjectInfos.Exists(BOID) Then

                Return m_Portal.ConfigurationInfo.BusinessObjectInfos(BOID)

            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Sizes the measures area from the text actually shown. The offset is the widest formatted
        ''' row group key plus the header's left edge. The width is the widest measure label. Each
        ''' result falls back to its default when smaller.
        ''' </summary>
        Private Sub CalculateMeasuresPositionAndSize(ByVal Draw As Forms.Drawing)
            Dim MaxOffset As Integer = 0
            Dim MaxWidth As Integer = 0

            ' Holds the captions already measured, so each distinct caption is measured only once
            ' across all rows.
            Dim Values As New Hashtable

            For Index As Integer = 0 To m_VisibleRowsHeaders.Count - 1
                Dim RowGCHeader As TGHeader = m_VisibleRowsHeaders(Index)

                ' Rows with an empty node key are skipped, so if none has a key both maxima stay 0
                ' and the defaults apply.
                If Not RowGCHeader.m_Node.Key = "" Then

                    ' Node levels start at 1, so level-1 selects the matching row group header
                    ' whose value format is used.
                    Dim Offset As Integer = CInt(Draw.GetTextWidth(GetFormattedText(CStr(RowGCHeader.m_Node.SortKey), m_RowGCHeaders(RowGCHeader.m_Node.Level - 1).ValueFormat(False), -1, False)))
                    Offset += RowGCHeader.m_Rect.Left

                    MaxOffset = Math.Max(MaxOffset, Offset)

                    For Index2 As Integer = 0 To m_MeasuresHeadersNormal.Count - 1
                        Dim MeasureHeader As TGHeader = m_MeasuresHeadersNormal(Index2)

                        If Not Values.ContainsKey(MeasureHeader.Caption) Then

                            Values.Add(MeasureHeader.Caption, MeasureHeader.Caption)

                            ' Min/max measures are sized with a "Max(...)" sample label. Others
                            ' use "(...)" plus 16 extra pixels. The width comes from the sample
                            ' digits, not from real values.
                            If MeasureHeader.m_CalculateMax OrElse MeasureHeader.m_CalculateMin Then
                                MaxWidth = Math.Max(MaxWidth, CInt(Draw.GetTextWidth("Max(" & MeasureHeader.Caption & ") = 000.00")))
                            Else

                                MaxWidth = Math.Max(MaxWidth, CInt(Draw.GetTextWidth("(" & MeasureHeader.Caption & ") = 000.00")) + 16)

                            End If

                        End If

                    Next

                End If

            Next

            ' Example: with default width 80, a measured 95 gives 97, while a measured 60 keeps
            ' 80. The offset below follows the same rule.
            If MaxWidth >= m_MeasuresDefaultWidthNormal Then
                m_MeasuresWidthNormal = MaxWidth + 2
            Else
                m_MeasuresWidthNormal = m_MeasuresDefaultWidthNormal
            End If

            If MaxOffset >= m_MeasuresDefaultOffsetNormal Then
                m_MeasuresOffsetNormal = MaxOffset + 2
            Else
                m_MeasuresOffsetNormal = m_MeasuresDefaultOffsetNormal
            End If

        End Sub

        ''' <summary>
        ''' Copies the layout by writing it to an in-memory stream and reading it back into the
        ''' target control.
        ''' </summary>
        Public Sub CopyConfiguration(ToControl As TreeGrid)
            Dim Stream As New IO.MemoryStream
            Dim Writer As New IO.BinaryWriter(Stream)
            Try
                Try
                    ' Set only while writing, and reset in Finally even if writing throws.
                    Me.m_IgnoreResetUsersettings = True
                    Me.OnGetLayoutStream(Writer)
                Finally
                    Me.m_IgnoreResetUsersettings = False
                End Try

                ' The stream must be rewound, or the reader would start at the end of the written
                ' data.
                Stream.Position = 0
                Dim Reader As New IO.BinaryReader(Stream)
                Try
                    ToControl.OnSetLayoutStream(Reader)
                Finally
                    Reader.Close()
                    Reader = Nothing
                End Try

            Finally
                Stream.Close()
                Stream = Nothing
                Writer.Close()
                Writer = Nothing
            End Try

            ' Marks the target's layout as initialised after the copy.
            ToControl.m_LayoutInitialised = True
        End Sub


#End Region


#Region "Methods"

        ''' <summary>
        ''' On any extraction failure the exception is logged and a clone of the input table is
        ''' returned, so callers still receive a table to loop over.
        ''' </summary>
        Private Function ExtractStreamColumns(ByVal Table As Table, Optional ByVal Definition As Table = Nothing) As Table
            Try
                Return Table.ExtractStreamColumns(Definition)
            Catch ex As Exception
                m_Portal.Trace.Log(ex, Me)
                Return Table.Clone
            End Try
        End Function

        ''' <summary>
        ''' Undoes the create subscription: forgets the consumer and detaches both create handlers.
        ''' It must unhook the same handler pair that was attached. The retry flag is left
        ''' unchanged.
        ''' </summary>
        Private Sub AsyncCreateFailedHandler(ByVal AsyncGetTableProvider As AsyncGetTableProvider, ByVal AsyncGetTableConsumer As AsyncGetTableConsumer, ByVal cust As Object, ByVal ex As System.Exception, ByRef retry As Boolean)
            m_AsyncTableConsumers.Remove(AsyncGetTableConsumer)
            RemoveHandler AsyncGetTableConsumer.AsyncDataAvailable, AddressOf AsyncCreateHandler
            RemoveHandler AsyncGetTableConsumer.AsyncDataRequestFailed, AddressOf AsyncCreateFailedHandler

        End Sub

        ''' <summary>
        ''' Counterpart for update requests; it detaches the update handler pair, not the create
        ''' pair.
        ''' </summary>
        Private Sub AsyncUpdateFailedHandler(ByVal AsyncGetTableProvider As AsyncGetTableProvider, ByVal AsyncGetTableConsumer As AsyncGetTableConsumer, ByVal cust As Object, ByVal ex As System.Exception, ByRef retry As Boolean)
            m_AsyncTableConsumers.Remove(AsyncGetTableConsumer)
            RemoveHandler AsyncGetTableConsumer.AsyncDataAvailable, AddressOf AsyncUpdateHandler
            RemoveHandler AsyncGetTableConsumer.AsyncDataRequestFailed, AddressOf AsyncUpdateFailedHandler

        End Sub

        ''' <summary>
        ''' Merges rows from a create request into m_Table by item ID. Unknown IDs are inserted;
        ''' known IDs update their existing row. The grid is refreshed only if the result had rows.
        ''' </summary>
        Private Sub AsyncCreateHandler(ByVal AsyncGetTableProvider As AsyncGetTableProvider, ByVal AsyncGetTableConsumer As AsyncGetTableConsumer, ByVal cust As Object, ByVal table As Table)
            Try
                Dim RowsInserted As Boolean = False
                If Not table Is Nothing AndAlso table.RowCount > 0 Then
                    ' Rows are read from the extracted table from here on, so m_IDColumn must
                    ' survive extraction.
                    table = ExtractStreamColumns(table)
                    For i As Integer = 0 To table.RowCount - 1
                        Dim ItemID As Long = CType(table.GetValue(i, m_IDColumn), Long)
                        Dim RowIndex As Integer = m_Table.GetBaseRowIndex(ItemID, m_IDColumn)
                        If RowIndex = -1 Then
                            Me.InsertByItemID(ItemID, table, i)
                        Else
                            m_Table.UpdateByItemID(ItemID, RowIndex, table, i)
                        End If
                    Next i
                    RowsInserted = True
                End If
                If RowsInserted Then
                    RefreshDataInner(True, True)
                End If
            Finally

                ' Runs even if merging throws, so the consumer is always released and cannot fire
                ' again.
                m_AsyncTableConsumers.Remove(AsyncGetTableConsumer)
                RemoveHandler AsyncGetTableConsumer.AsyncDataAvailable, AddressOf AsyncCreateHandler
                RemoveHandler AsyncGetTableConsumer.AsyncDataRequestFailed, AddressOf AsyncCreateFailedHandler
            End Try


        End Sub

        ''' <summary>
        ''' cust must be an ArrayList of CollectInfo for the items requested. Returned rows are
        ''' merged like in AsyncCreateHandler. Each returned ID is struck off the list, and the
        ''' requested items left over are deleted from the grid.
        ''' </summary>
        Private Sub AsyncUpdateHandler(ByVal AsyncGetTableProvider As AsyncGetTableProvider, ByVal AsyncGetTableConsumer As AsyncGetTableConsumer, ByVal cust As Object, ByVal table As Table)
            Try
                Dim CollectInfos As ArrayList = CType(cust, ArrayList)
                Dim TableModified As Boolean = False
                If Not table Is Nothing AndAlso table.RowCount > 0 Then
                    ' Selection is recorded before rows change, presumably so it can be restored
                    ' after the refresh.
                    RememberSelectedIDs()
                    table = ExtractStreamColumns(table)
                    For i As Integer = 0 To table.RowCount - 1
                        Dim ItemID As Long = CType(table.GetValue(i, m_IDColumn), Long)
                        ' Only the first CollectInfo with this ID is removed, so a duplicated
                        ' request entry leaves a copy behind for deletion.
                        For j As Integer = 0 To CollectInfos.Count - 1
                            Dim CollectInfo As CollectInfo = CType(CollectInfos(j), CollectInfo)
                            If CollectInfo.ItemID = ItemID Then
                                CollectInfos.RemoveAt(j)
                                Exit For
                            End If
                        Next
                        Dim RowIndex As Integer = m_Table.GetBaseRowIndex(ItemID, m_IDColumn)
                        If RowIndex = -1 Then
                            Me.InsertByItemID(ItemID, table, i)
                        Else
                            m_Table.UpdateByItemID(ItemID, RowIndex, table, i)
                        End If
                    Next i
                    TableModified = True
                End If
                ' Example: requested IDs 5, 7 and 9 with rows returned for 5 and 9 leave 7, which
                ' is passed to DeleteByRowIndex together with the current row's ID.
                If CollectInfos.Count > 0 Then
                    Dim CurrentID As Long = 0
                    If m_Table.CurrentRowIndex > -1 Then
                        CurrentID = CType(m_Table.GetValue(m_Table.CurrentRowIndex, m_IDColumn), Long)
                    End If
                    ' Its result replaces the flag set by the merge above, so this call alone
                    ' decides whether the grid refreshes once leftovers exist.
                    TableModified = Me.DeleteByRowIndex(CurrentID, CollectInfos, False)
                End If
                If TableModified Then
                    RefreshDataInner(True, True)

                End If
            Finally
                ' Always releases the consumer and detaches the update handlers, including after
                ' an exception.
                m_AsyncTableConsumers.Remove(AsyncGetTableConsumer)
                RemoveHandler AsyncGetTableConsumer.AsyncDataAvailable, AddressOf AsyncUpdateHandler
                RemoveHandler AsyncGetTableConsumer.AsyncDataRequestFailed, AddressOf AsyncUpdateFailedHandler
            End Try

        End Sub


        ' Retourne la colonne BWTCode
        Private Function GetAutoBWTCodeColumn() As String
            ' Same table matching as GetAutoIDColumn, but the returned name ends in "BWTNode".
            If InStr(m_SQL, " * ") > 0 AndAlso Not DefaultBusinessObjectInfo Is Nothing Then
                Dim parts() As String = DefaultBusinessObjectInfo.Tables.Split(";".ToCharArray)
                For i As Integer = 0 To parts.GetUpperBound(0)
                    If InStr(m_SQL.ToLower(CultureInfo.InvariantCulture), parts(i).ToLower(CultureInfo.InvariantCulture)) > 0 Then
                        Return m_Portal.ConfigurationInfo.GetTableInfo(parts(i)).Prefix & "BWTNode"
                    End If
                Next i
            End If
            Return ""
        End Function

        ''' <summary>
        ''' Assumes the SQL begins with "select " (7 characters). Any existing TOP clause is
        ''' replaced, and one row more than TopCount is requested. A TopCount of 0 or less returns
        ''' the SQL unchanged.
        ''' </summary>
        Private Function ReplaceTop(ByVal SQL As String, ByVal TopCount As Integer) As String
            If TopCount > 0 Then
                Dim StartIndex As Integer = 7
                If SQL.StartsWith("select top", StringComparison.InvariantCultureIgnoreCase) Then
                    ' InStr is 1-based, so the space it finds after the TOP number is also the
                    ' 0-based index of the next character. Example: "select top 10 a from t" gives
                    ' 14, and with TopCount 50 the result is "SELECT TOP 51 a from t".
                    StartIndex = InStr(12, SQL, " ")
                End If
                TopCount += 1
                SQL = "SELECT TOP " & CStr(TopCount) & " " & SQL.Substring(StartIndex)
            End If
            Return SQL
        End Function

        ''' <summary>
        ''' Builds the clause without the WHERE keyword, joining each non-empty part in parentheses
        ''' with AND. It returns "" when every part is empty. Part order: user where, invisible
        ''' where (only if enabled), additional where, restriction, additional restrictions,
        ''' full-text filter, grid filter, BO restriction and filter control restriction.
        ''' </summary>
        Private Function GetWherePart(ByVal SQL As String, ByVal AdditionalWhere As String, ByVal UseFilterExpression As Boolean) As String
            Dim WherePart As String = ""
            ' Example: user where "a=1", enabled invisible where "b=2" and no additional where
            ' give "( a=1 ) AND ( b=2 )". A restriction "c=3" then appends " AND ( c=3 )".
            If m_SQLWhere = "" Then
                If m_SQLWhereInvisible <> "" AndAlso m_UseInvisibleWhere Then
                    If AdditionalWhere = "" Then
                        WherePart = "( " & m_SQLWhereInvisible & " )"
                    Else
                        WherePart = "( " & m_SQLWhereInvisible & " ) AND ( " & AdditionalWhere & " )"
                    End If
                ElseIf AdditionalWhere <> "" Then
                    WherePart = "( " & AdditionalWhere & " )"
                End If
            ElseIf m_SQLWhereInvisible = "" OrElse Not m_UseInvisibleWhere Then
                If AdditionalWhere = "" Then
                    WherePart = "( " & m_SQLWhere & " )"
                Else
                    WherePart = "( " & m_SQLWhere & " ) AND ( " & AdditionalWhere & " )"
                End If
            ElseIf AdditionalWhere = "" Then
                WherePart = "( " & m_SQLWhere & " ) AND ( " & m_SQLWhereInvisible & " )"
            Else
                WherePart = "( " & m_SQLWhere & " ) AND ( " & m_SQLWhereInvisible & " ) AND ( " & AdditionalWhere & " )"
            End If

            If m_SQLRestriction <> "" Then
                If WherePart = "" Then
                    WherePart = "( " & m_SQLRestriction & " )"
                Else
                    WherePart = WherePart & " AND ( " & m_SQLRestriction & " )"
                End If
            End If

            If m_SQLAdditionalRestrictionsHT.Count <> 0 Then
                For Each Restriction As KeyValuePair(Of String, String) In m_SQLAdditionalRestrictionsHT
                    Dim RestrictionValue As String = Restriction.Value
                    ' The [{IDFIELD}] placeholder is replaced case-insensitively with the ID
                    ' column; restrictions that end up empty are skipped.
                    RestrictionValue = TrimString(Replace(RestrictionValue, "[{IDFIELD}]", IDColumn, , , CompareMethod.Text))
                    If RestrictionValue <> "" Then
                        If WherePart = "" Then
                            WherePart = "( " & RestrictionValue & " )"
                        Else
                            WherePart = WherePart & " AND ( " & RestrictionValue & " )"
                        End If
                    End If
                Next
            End If

            ' The full-text condition is added to the SQL only when the local filter text is not
            ' applied in memory. It is wrapped as "(...)" without inner spaces, unlike the other
            ' parts.
            If m_FilterLocal <> "" AndAlso Not UseLocalFilter() Then
                If WherePart <> "" Then
                    WherePart &= " AND "
                End If
                WherePart = WherePart & "(" & Nortavex.ContainerFactory.GetItem(Of IFullTextSearch)(Nothing).GetFulltextSearchSQL(m_FilterLocal, Portal.CurrentInstance.GetItemIDbyGUID(BusinessObjectGUID), IDColumn) & ")"
            End If

            Try
                Dim GridFilterRestriction As String = String.Empty
                ' If the container or business item is Nothing, the null-conditional yields
                ' Nothing and the block is skipped.
                If Container?.BusinessItem?.Properties.Exists("Runtime_View_GridFilterId") Then
                    Dim GridFilterId As Long = Container.BusinessItem.Properties("Runtime_View_GridFilterId").ValueAsInt64
                    Dim GridFilter As BusinessObjects.SimpleSQLFilter = Me.FilterToolbar.GetFilterFromDB(GridFilterId)
                    If GridFilter IsNot Nothing Then
                        ' Both [{IDFIELD}] and [{FOLDERID}] are substituted. Any failure here is
                        ' traced and only the grid filter part is dropped; the rest of the clause
                        ' is kept.
                        GridFilterRestriction = TrimString(Replace(GridFilter.SQLRestriction, "[{IDFIELD}]", IDColumn, , , CompareMethod.Text))
                        GridFilterRestriction = TrimString(Replace(GridFilterRestriction, "[{FOLDERID}]", Container.BusinessItem.Properties("Runtime_Selected_View_ID").ValueAsString, , , CompareMethod.Text))
                    End If
                End If
                If GridFilterRestriction <> "" Then
                    If WherePart = "" Then
                        WherePart = "( " & GridFilterRestriction & " )"
                    Else
                        WherePart = WherePart & " AND ( " & GridFilterRestriction & " )"
                    End If
                End If
            Catch ex As Exception
                TraceError(ex)
            End Try

            ' The SQL argument is used only to derive this business object restriction.
            Dim BORestriction As String = GetBORestriction(SQL)
            If BORestriction <> "" Then
                If WherePart = "" Then
                    WherePart = "( " & BORestriction & " )"
                Else
                    WherePart = WherePart & " AND ( " & BORestriction & " )"
                End If
            End If

            Dim FilterControlRestriction As String = GetFilterControlRestriction()
            If FilterControlRestriction <> "" Then
                If WherePart = "" Then
                    WherePart = "( " & FilterControlRestriction & " )"
                Else
                    WherePart = WherePart & " AND ( " & FilterControlRestriction & " )"
                End If
            End If

            Return WherePart
        End Function
#End Region


    End Class

End Namespace
