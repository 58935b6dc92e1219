' Builds and maintains the OLAP (cube) view of the tree grid. It opens the cube business item
' named in the grid's statement and attaches the cube's filter columns to matching headers. It
' queries aggregated data using the row and column group headers, the first measure and the where
' clause. It can then pad the result with empty combinations and feeds the nodes into an
' OLAPTable. It also sizes the row header border and column widths, and keeps the toolbar label
' for the cube's last refresh date current. OpenCube must have set m_CubeBI before any data is
' loaded; CloseCube releases the cube and its header filters.
Imports OblaTec.BW2Browser.Controls.Design
Imports OblaTec.BW2Browser.Controls.Grid
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.bw2global

Namespace Controls
Partial Public Class TreeGrid
    Inherits OblaTec.BW2Browser.Forms.Control
    Implements Forms.IScrollable, IFilterable, OblaTec.BW2Browser.Infos.IUpdatableGridInfo

#Region " State Properties  "

#End Region

    ''' <summary>
    ''' Builds a new OLAPTable on every call from the current row and column node collections, so
    ''' the nodes must already be rebuilt. The upper bound of the second dimension of Values is
    ''' passed along, and SetData then fills the table.
    ''' </summary>
    Private Sub CalcOLAPData(ByVal RowUBound As Integer, ByVal ColUBound As Integer, ByVal Indices(,) As Integer, ByVal Counts() As Integer, ByVal Values(,) As Double, ByVal IndicesUBound As Integer)
        Me.m_OLAPTable = New OblaTec.BW2Browser.Controls.Grid.OLAPTable(Me.m_RowNodes, Me.m_ColNodes, Values.GetUpperBound(1))
        Me.m_OLAPTable.SetData(RowUBound, ColUBound, Indices, Counts, Values, IndicesUBound)
    End Sub

    ''' <summary>
    ''' Reapplies user column widths that were remembered per column-node key, touching a node only
    ''' when its size differs. Keys with no matching column node are gathered first and removed
    ''' after the loop, because removing them while the key enumerator runs would invalidate it. On
    ''' any exception, all widths fall back to the defaults.
    ''' </summary>
    Private Sub SetSizeColumnsOLAP()
        Try
            If Me.m_Style = StyleTypes.OLAP AndAlso Me.m_ColNodesWidths.Count > 0 AndAlso Me.m_ColNodes.Count > 0 Then
                Dim alOldGroups As New ArrayList
                Dim enu As Collections.IEnumerator = Me.m_ColNodesWidths.Keys.GetEnumerator()
                Dim sKey As String
                While enu.MoveNext()
                    sKey = CStr(enu.Current)
                    If Me.m_ColNodes.KeyExists(sKey) Then
                        Dim iNodeIndex As Integer = Me.m_ColNodes.GetIndexFromKey(sKey)
                        Dim pixels As Integer = CInt(Me.m_ColNodesWidths.Item(enu.Current))
                        If pixels <> Me.m_ColNodes.Item(iNodeIndex).Size Then
                            Me.m_ColNodes.SetSize(iNodeIndex, pixels)
                        End If
                    Else
                        'inthidden, dan kan data niet meer passen, dan zijn eerdere instellingen niet meer van toepassing. Deze zijn dan ook weg gedaan.
                        alOldGroups.Add(sKey)
                    End If
                End While

                For Counter As Integer = 0 To alOldGroups.Count - 1
                    Me.m_ColNodesWidths.Remove(alOldGroups(Counter))
                Next
            End If
        Catch ex As Exception
            Me.AutosizeToDefaultWidth()
            Me.TraceError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Gives the measure headers and the row group headers the same width and records it as the
    ''' OLAP row border width; SetWidth is called only for headers whose width differs.
    ''' </summary>
    Private Sub UpdateOLAPRowsHeadersWidth(ByVal Width As Integer)
        'change GC, MC width
        For Position As Integer = 0 To Me.m_MeasuresHeaders.Count - 1
            If Me.m_MeasuresHeaders(Position).GetWidth <> Width Then
                Me.m_MeasuresHeaders(Position).SetWidth(Width)
            End If
        Next

        For Position As Integer = 0 To Me.m_RowGCHeaders.Count - 1
            If Me.m_RowGCHeaders(Position).GetWidth <> Width Then
                Me.m_RowGCHeaders(Position).SetWidth(Width)
            End If
        Next
        Me.m_OLAPRowGCWidth = Width
    End Sub

    ''' <summary>
    ''' The tooltip always begins with the label text. The caption stays as passed in, which is
    ''' empty for both callers, when there is no cube or the stored refresh date is the default Date
    ''' (zero ticks). Otherwise the tooltip adds the full date and the medium user text on new
    ''' lines, and the caption becomes the short date plus the short user text.
    ''' </summary>
    Private Sub CubeLastRefreshCaptions(ByRef Caption As String, ByRef Tooltip As String)
        Tooltip = Me.GetCaptionByKey("LastRefreshDate") & ": "
        If Not Me.m_CubeBI Is Nothing Then
            Dim LastRefreshDate As Date = CType(Me.m_CubeBI.Properties("Cube_LastRefreshDate").Value, Date)
            If LastRefreshDate.Ticks <> 0 Then
                Dim LastRefreshUser As Long = CLng(Me.m_CubeBI.Properties("Cube_LastRefresh_User_ID").Value)
                Tooltip = Tooltip & ControlChars.NewLine & Format(LastRefreshDate, "General Date") _
                                & ControlChars.NewLine & Me.m_Portal.BusinessItemTextService.GetText(LastRefreshUser, ItemCacheFormat.Medium)
                Caption = Format(LastRefreshDate, "Short Date") & ", " & Me.m_Portal.BusinessItemTextService.GetText(LastRefreshUser, ItemCacheFormat.Short)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds the last-refresh label to the standard toolbar in OLAP style;
    ''' UpdateCubeLastRefreshMenuItem later changes it under the same key.
    ''' </summary>
    Private Sub AddCubeLastRefreshMenuItem()
        If Me.m_Style = StyleTypes.OLAP Then
            Dim Tooltip As String = ""
            Dim Caption As String = ""
            Me.CubeLastRefreshCaptions(Caption, Tooltip)
            Me.AddLabel(Me.m_TB_Standard, "OLAPLastRefreshCaption", Caption, Tooltip)
        End If
    End Sub

    Private Sub UpdateCubeLastRefreshMenuItem()
        If Me.m_Style = StyleTypes.OLAP Then
            Dim Tooltip As String = ""
            Dim Caption As String = ""
            Me.CubeLastRefreshCaptions(Caption, Tooltip)

            ' Nothing happens when the label was never added, and each property is assigned only
            ' when its value actually changed.
            If Me.m_TB_Standard.Exists("OLAPLastRefreshCaption") Then
                Dim mi As OblaTec.BW2Browser.Tools.MenuItem = Me.m_TB_Standard.Item("OLAPLastRefreshCaption")

                If mi.CurrentCaption <> Caption Then
                    mi.CurrentCaption = Caption
                End If
                If mi.CurrentToolTipText <> Tooltip Then
                    mi.CurrentToolTipText = Tooltip
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Measures every row node reached from position 0 through NextHierarchal(False) until it
    ''' returns a negative position, and keeps the widest result. The result is never below the
    ''' default header width. Example: a caption measuring 80 gives 82, which becomes 98 when the
    ''' node has children, and 108 with a level indent of 10.
    ''' </summary>
    Private Sub AutosizeRowGCBorderToMax()
        If Me.m_Style = StyleTypes.OLAP Then
            Dim iWidth As Integer = Grid.TGHeaders.TGHeader.m_DefaultWidth
            Dim graphics As Drawing.Graphics = Nothing
            Try
                graphics = Me.Container.CreateGraphics
                Dim iPosition As Integer = 0
                While iPosition >= 0
                    Dim currentNode As Grid.TGNodes.Node = Me.m_RowNodes.Item(iPosition)
                    Dim sCaption As String = Me.GetCaptionByKey(CStr(currentNode.SortKey))
                    ' The first node with an empty caption is the grand total, so the "total"
                    ' caption is measured instead.
                    If sCaption = "" AndAlso iPosition = 0 Then sCaption = Me.GetCaptionByKey("total")
                    Dim newWidth As Integer = CInt(Me.m_Formatting.GetWidth(graphics, sCaption, "row", currentNode, Nothing)) + 2
                    If newWidth < Grid.TGHeaders.TGHeader.m_DefaultMinimumWidth Then newWidth = Grid.TGHeaders.TGHeader.m_DefaultMinimumWidth
                    If currentNode.ChildCount > 0 Then
                        'If the current row has child-rows than there is a space left 
                        'and right for a (+) and (-). The child-rows itself are also
                        'indented to fit the + and - signs. The width woth should be
                        'sufficient for them.
                        newWidth += 16
                    End If
                    ' Row nodes are indented by level, so the indent for this node's level adds to
                    ' its needed width.
                    newWidth += Me.m_RowIndentions(currentNode.Level)
                    iWidth = Math.Max(newWidth, iWidth)
                    iPosition = currentNode.NextHierarchal(False)
                End While
            Finally
                ' The Graphics from CreateGraphics is disposed even when a measurement throws.
                If Not graphics Is Nothing Then
                    graphics.Dispose()
                    graphics = Nothing
                End If
            End Try
            Me.m_OLAPRowGCWidth = iWidth
        End If
    End Sub

    ''' <summary>
    ''' Drops all remembered column widths, resets the column nodes to their default sizes and
    ''' recomputes the row border width, with the autosize button set to the default state.
    ''' </summary>
    Private Sub AutosizeToDefaultWidth()
        If Me.m_Style = StyleTypes.OLAP Then
            Me.UpdateAutosizeButton(AutosizeOLAPColumns.ToDefault)
            Me.m_ColNodesWidths.Clear()
            Me.m_ColNodes.ResetSize()
            Me.AutosizeRowGCBorderToMax()
        End If
    End Sub

    ''' <summary>
    ''' Gives every column node one common width: the widest measured caption, with no level indent,
    ''' starting from the minimum header width. All nodes are measured before any size is set, so
    ''' the widest caption decides the width for all of them.
    ''' </summary>
    Private Sub AutosizeToMaxWidth()
        If Me.m_Style = StyleTypes.OLAP Then
            Me.UpdateAutosizeButton(AutosizeOLAPColumns.ToMax)
            Dim iMaxWidth As Integer = Grid.TGHeaders.TGHeader.m_DefaultMinimumWidth
            Dim iPosition As Integer = 0
            Dim graphics As Drawing.Graphics = Nothing
            Try
                graphics = Me.Container.CreateGraphics
                iPosition = 0
                While iPosition >= 0
                    Dim currentNode As Grid.TGNodes.Node = Me.m_ColNodes.Item(iPosition)
                    Dim sCaption As String = Me.GetCaptionByKey(CStr(currentNode.SortKey))
                    If sCaption = "" AndAlso iPosition = 0 Then sCaption = Me.GetCaptionByKey("total")
                    Dim newWidth As Integer = CInt(Me.m_Formatting.GetWidth(graphics, sCaption, "col", currentNode, Nothing)) + 2
                    If newWidth < Grid.TGHeaders.TGHeader.m_DefaultMinimumWidth Then newWidth = Grid.TGHeaders.TGHeader.m_DefaultMinimumWidth
                    If currentNode.ChildCount > 0 Then
                        'If the current row has child-rows than there is a space left 
                        'and right for a (+) and (-). The child-rows itself are also
                        'indented to fit the + and - signs. The width woth should be
                        'sufficient for them.
                        newWidth += 16
                    End If
                    iMaxWidth = Math.Max(newWidth, iMaxWidth)
                    iPosition = currentNode.NextHierarchal(False)
                End While
            Finally
                If Not graphics Is Nothing Then
                    graphics.Dispose()
                    graphics = Nothing
                End If
            End Try

            'change all misc column widths
            iPosition = 0
            ' Applies the maximum width to the same nodes the measuring pass visited, in the same
            ' hierarchical order.
            While iPosition >= 0
                Me.m_ColNodes.SetSize(iPosition, iMaxWidth)
                iPosition = Me.m_ColNodes.Item(iPosition).NextHierarchal(False)
            End While
            ' The column widths are pushed to the view first, and then the row border width is
            ' recomputed.
            Me.UpdateOLAPColumnWidths()
            Me.AutosizeRowGCBorderToMax()
        End If
    End Sub

    ''' <summary>
    ''' Parses the cube reference from m_SQL after its first seven characters. If it contains
    ''' "byguid(", the text from eight characters past that marker, with closing parentheses
    ''' removed, is taken as a GUID. Otherwise the remaining text is looked up as a cube name.
    ''' </summary>
    Private Sub OpenCube()
        Dim CubeSchemeID As Long = Me.m_Portal.GetItemIDbyGUID("3bee0d0c-a81a-4841-8bd6-7164f808705c")
        Dim CubeFullname As String = Me.m_SQL.Substring(7)
        CubeFullname = CubeFullname.Replace("}]", "")

        'Check or a GUID behind the BYGUID keyword.
        Dim CubeGUID As String = ""
        Dim ByGuidPos As Integer = CubeFullname.IndexOf("byguid(", System.StringComparison.InvariantCultureIgnoreCase)
        If ByGuidPos <> -1 Then
            CubeGUID = CubeFullname.Substring(ByGuidPos + 8)
            CubeGUID = CubeGUID.Replace(")", "")
        End If

        Dim CubeID As Long = 0
        If CubeGUID <> "" Then
            CubeID = Me.m_Portal.GetItemIDbyGUID(CubeGUID)
        Else
            CubeID = Me.m_Portal.Cache.LookupItemID("3bee0d0c-a81a-4841-8bd6-7164f808705c", CubeFullname, "[{Cube_Name}]", False)
        End If

        Dim CubeExists As Boolean = False
        ' CubeExists becomes true only when a cube is newly opened, so re-running with the same
        ' cube keeps its already attached filter columns.
        If CubeID <> 0 Then
            If Me.m_CubeBI Is Nothing Then
                Me.m_CubeBI = CType(Me.OpenItem(CubeID, CubeSchemeID, OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle.OpenReadOnly), OblaTec.BW2Browser.BusinessObjects.Cube)
                CubeExists = True
            ElseIf Me.m_CubeBI.ID <> CubeID Then 'changed grid CubeId
                Me.CloseCube()
                Me.m_CubeBI = CType(Me.OpenItem(CubeID, CubeSchemeID, OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle.OpenReadOnly), OblaTec.BW2Browser.BusinessObjects.Cube)
                CubeExists = True
            End If
        End If

        ' No cube could be found or opened. The table is emptied, a message is shown (in the edit
        ' item's statement input when editing), and an exception is thrown so that loading stops.
        If Me.m_CubeBI Is Nothing Then
            Me.m_Table = New OblaTec.BW2Browser.Tools.Table

            Dim Caption As String = Me.GetCaptionByKey("GridCouldNotLoadData")
            Dim sDescription As String = Me.GetCaptionByKey("GridOLAPErrorCubeDoesNotExist")
            Dim ex As System.Exception = New System.Exception(sDescription.Replace("[{CubeName}]", CubeFullname))
            ' If showing or logging the message fails, the error is only traced, and the throw
            ' below still happens.
            Try
                If Me.m_EditItem Is Nothing Then
                    If Me.IsUserSolutionDeveloper Then
                        Me.BalloonBox(Caption & ": " & ex.Message, Me.m_txtTitleBW2StatementError, "msgbox2", Nothing, Nothing)
                    Else
                        Me.BalloonBox(Caption, Me.m_txtTitleBW2StatementError, "msgbox2", Nothing, Nothing)
                    End If
                Else
                    Me.m_EditItem.Host("InputSQLStatement").BalloonBox(ex.Message, Me.m_txtTitleBW2StatementError, "msgbox2", Nothing, Nothing)
                End If
                Me.m_Portal.Trace.Log(ex, Me)
            Catch
                Me.TraceError(ex)
            End Try
            Throw New System.Exception(Caption & ": " & ex.Message)
        Else
            If CubeExists Then
                Me.InitCubeFilterColumns()
                If Me.m_SaveUserSettings Then Me.LoadUserOLAPFilterColumns()
            End If
        End If
    End Sub

    ''' <summary>
    ''' For each filter column of the cube, looks up the header by the alias when one is set,
    ''' otherwise by the name, and gives it a new ColumnFilter. Columns without a header are
    ''' skipped. Errors are traced, not rethrown, so a grid can open without filters.
    ''' </summary>
    Private Sub InitCubeFilterColumns()
        Try
            Dim filterColumns As BusinessObjects.Cube.FilterColumn() = Me.m_CubeBI.GetFilterColumns
            If Not filterColumns Is Nothing Then
                For Counter As Integer = 0 To filterColumns.GetUpperBound(0)
                    Dim filterColumn As BusinessObjects.Cube.FilterColumn = filterColumns(Counter)
                    Dim grdHeader As Grid.TGHeaders.TGHeader = Nothing
                    If filterColumn.AliasName <> "" Then
                        grdHeader = Me.GetHeaderByNameOrTranslation(filterColumn.AliasName)
                    Else
                        grdHeader = Me.GetHeaderByNameOrTranslation(filterColumn.Name)
                    End If
                    If Not grdHeader Is Nothing Then
                        grdHeader.m_ColumnsFilter = New Grid.Filters.ColumnFilter(grdHeader, filterColumn)
                    End If
                Next
            End If
        Catch ex As System.Exception
            Me.TraceError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The cube is closed before the header filters are disposed, and the reference is cleared
    ''' last, so a later OpenCube opens the cube anew.
    ''' </summary>
    Private Sub CloseCube()
        If Not Me.m_CubeBI Is Nothing Then
            Dim BItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem = Me.m_CubeBI
            Me.CloseBItem(BItem)
            Me.DisposeCubeFilterColumns()
            Me.m_CubeBI = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Visits all five header collections (pool, measures, row group, column group, hidden),
    ''' because a header carrying a filter may have been moved into any of them.
    ''' </summary>
    Private Sub DisposeCubeFilterColumns()
        Dim pGrdHeaders(4) As Grid.TGHeaders
        pGrdHeaders(0) = Me.m_PoolHeaders
        pGrdHeaders(1) = Me.m_MeasuresHeaders
        pGrdHeaders(2) = Me.m_RowGCHeaders
        pGrdHeaders(3) = Me.m_ColGCHeaders
        pGrdHeaders(4) = Me.m_HiddenHeaders
        For gCounter As Integer = 0 To pGrdHeaders.GetUpperBound(0)
            For hCounter As Integer = 0 To pGrdHeaders(gCounter).Count - 1
                Dim grdHeader As TGHeaders.TGHeader = pGrdHeaders(gCounter).Item(hCounter)
                If Not grdHeader.m_ColumnsFilter Is Nothing Then
                    grdHeader.m_ColumnsFilter.Dispose()
                    grdHeader.m_ColumnsFilter = Nothing
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' A case-insensitive key keeps the first spelling that is seen. Example: Rows
    ''' {"Year","region"} and Columns {"YEAR"} give two names, "Year" and "region". Their order
    ''' follows Hashtable enumeration, not input order.
    ''' </summary>
    Friend Function GetCubeFilterRows(ByVal Rows() As String, Optional ByVal Columns() As String = Nothing) As String()
        ' The names of Rows and Columns, each once (compared ignoring case); Nothing when both
        ' are empty.
        Dim pRowNames As Collections.Hashtable = New Collections.Hashtable
        For Each names As String() In New String()() {Rows, Columns}
            If names Is Nothing Then Continue For
            For Each name As String In names
                If String.IsNullOrEmpty(name) Then Continue For
                Dim key As String = name.ToLowerInvariant()
                If Not pRowNames.ContainsKey(key) Then pRowNames(key) = name
            Next
        Next
        If pRowNames.Count > 0 Then
            Dim CubeFilterRows(pRowNames.Count - 1) As String
            Dim position As Integer = 0
            Dim enu As Collections.IEnumerator = pRowNames.Keys.GetEnumerator
            While enu.MoveNext
                CubeFilterRows(position) = CStr(pRowNames(enu.Current))
                position += 1
            End While
            Return CubeFilterRows
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Combines the grid's where clause with the column filter restriction when asked. Example:
    ''' where "A=1" and restriction "B=2" give "A=1 AND ( B=2 )"; an empty where gives "( B=2 )".
    ''' The result then passes through ReplaceSQL.
    ''' </summary>
    Friend Function GetCubeWhere(ByVal ApplyColumnFilters As Boolean) As String
        Dim Result As String = Me.GetWherePart(Me.m_SQLWhere, "", True)
        If ApplyColumnFilters Then
            Dim Restriction As String = Me.GetCubeRestriction()
            If Restriction <> "" Then
                If Result = "" Then
                    Result = "( " & Restriction & " )"
                Else
                    Result &= " AND ( " & Restriction & " )"
                End If
            End If
        End If
        Return Me.ReplaceSQL(Result, True, Nothing)
    End Function

    ''' <summary>
    ''' Only the first measure header decides the aggregation: COUNT when it is a count measure,
    ''' otherwise SUM, which is also used when there are no measures.
    ''' </summary>
    Friend Function GetCubeAggregation() As String
        Dim Result As String = "SUM"
        If Me.m_MeasuresHeaders.Count > 0 AndAlso Me.IsCountMeasure(Me.m_MeasuresHeaders(0)) Then
            Result = "COUNT"
        End If
        Return Result
    End Function

    ''' <summary>
    ''' A BW2IOException leads to exactly one identical retry; if the retry fails too, that
    ''' exception propagates. Other exceptions propagate unchanged.
    ''' </summary>
    Friend Function GetCubeData(ByVal Restriction As String, ByVal MeasureColumnName As String, ByVal Aggregation As String, ByVal RowNames() As String, ByVal ColumnNames() As String) As OblaTec.BW2Browser.Tools.Table
        Try
            Return Me.m_CubeBI.GetDataTable(Restriction, MeasureColumnName, Aggregation, RowNames, ColumnNames)
        Catch bIoEx As OblaTec.BW2Global.BW2IOException
            Try
                Return Me.m_CubeBI.GetDataTable(Restriction, MeasureColumnName, Aggregation, RowNames, ColumnNames)
            Catch
                Throw
            End Try
        Catch ex As System.Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads the cube result into m_Table. When loading is not possible, m_Table becomes an empty
    ''' table and any reason is shown. On a query failure m_Table is also emptied, a message is
    ''' shown, and a wrapped exception is thrown to the caller.
    ''' </summary>
    Private Sub SetDataFromCube(ByVal ApplyColumnFilters As Boolean)
        Dim strErrorMessage As String = ""

        If Not Me.IsAbleToLoadCubeData(strErrorMessage) Then
            If strErrorMessage <> "" Then
                Me.Container.BusinessItem.ShowInformation(Of IInteractive)(strErrorMessage, "Prime", True, Nothing)
            End If
            Me.m_Table = New OblaTec.BW2Browser.Tools.Table
            Exit Sub
        End If

        ' A cube whose base table is missing but can be created is refreshed through the cube
        ' refresh service before it is queried.
        If Not Me.m_CubeBI.BaseTableExists AndAlso Me.m_CubeBI.GetBaseTableCreateStatement <> "" Then
            Dim CubeRefreshService As OblaTec.BW2Browser.Tools.ICubeRefreshService = Nortavex.ContainerFactory.GetItem(Of OblaTec.BW2Browser.Tools.ICubeRefreshService)(Nothing)
            CubeRefreshService.RefreshCube(Me.m_CubeBI.ID)
        End If

        'Cube rijen bepalen
        Dim pRowNames(Me.m_RowGCHeaders.Count - 1) As String
        For Position As Integer = 0 To Me.m_RowGCHeaders.Count - 1
            'The cubes are stored in Lowlevel Sql Server.
            'Lowlevel SQL Server is case sensative.
            pRowNames(Position) = Me.m_RowGCHeaders(Position).FieldName
        Next

        'Cube kolommen bepalen
        Dim pColumnNames(Me.m_ColGCHeaders.Count - 1) As String
        For Position As Integer = 0 To Me.m_ColGCHeaders.Count - 1
            'The cubes are stored in Lowlevel Sql Server.
            'Lowlevel SQL Server is case sensative.
            pColumnNames(Position) = Me.m_ColGCHeaders(Position).FieldName
        Next
        ' The distinct names from the row and column headers are appended after the row header
        ' names. Example: 2 row headers and 3 distinct names give upper bound 2 + 2 = 4, that is,
        ' five row names.
        Dim FilterRows As String() = Me.GetCubeFilterRows(pRowNames, pColumnNames)
        If Not FilterRows Is Nothing Then
            Dim GCCounter As Integer = Me.m_RowGCHeaders.Count
            ReDim Preserve pRowNames(GCCounter + FilterRows.GetUpperBound(0))
            For FilterCounter As Integer = 0 To FilterRows.GetUpperBound(0)
                pRowNames(GCCounter + FilterCounter) = FilterRows(FilterCounter)
            Next
        End If

        Dim sMeasureColumnName As String = ""
        ' Only the first measure header is queried; without measures the name stays empty.
        If Me.m_MeasuresHeaders.Count > 0 Then
            sMeasureColumnName = Me.m_MeasuresHeaders(0).FieldName
        End If

        Dim sRestriction As String = Me.GetCubeWhere(ApplyColumnFilters)
        Dim sAggregation As String = Me.GetCubeAggregation()

        'Cube laden
        Try
            m_Table = Me.GetCubeData(sRestriction, sMeasureColumnName, sAggregation, pRowNames, pColumnNames)

        Catch bIOEx As OblaTec.BW2Global.BW2IOException
            m_Table = New OblaTec.BW2Browser.Tools.Table
            Dim Caption As String = Me.GetCaptionByKey("BW2CommunicationError")
            If Me.m_App.Interactive Then
                If Me.IsUserSolutionDeveloper Then Caption = Caption & ": " & bIOEx.Message
                Me.BalloonBox(Caption, Me.m_txtTitleBW2StatementError, "msgbox2", Nothing, Nothing)
                Me.TraceError(bIOEx)
            End If
            Throw New System.Exception(Caption & ": " & bIOEx.Message)

        Catch ex As System.Exception
            m_Table = New OblaTec.BW2Browser.Tools.Table

            Dim Caption As String = Me.GetCaptionByKey("GridCouldNotLoadData")
            Try
                If Me.IsUserSolutionDeveloper Then
                    Me.BalloonBox(Caption & ": " & ex.Message, Me.m_txtTitleBW2StatementError, "msgbox2", Nothing, Nothing)
                Else
                    Me.BalloonBox(Caption, Me.m_txtTitleBW2StatementError, "msgbox2", Nothing, Nothing)
                End If
                Me.m_Portal.Trace.Log(ex, Me)
            Catch
                Me.TraceError(ex)
            End Try
            Throw New System.Exception(Caption & ": " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' In edit mode this always returns True. Otherwise it returns False with no message when there
    ''' is no measure or no row and column group header at all. Row and column group counts are both
    ''' checked against m_MaxOLAPColumnsToView, and going over either returns a message.
    ''' </summary>
    Friend Function IsAbleToLoadCubeData(ByRef ErrorMessage As String) As Boolean
        If Not Me.Container.InEditmode Then
            If Me.m_MeasuresHeaders.Count <= 0 OrElse (Me.m_RowGCHeaders.Count <= 0 AndAlso Me.m_ColGCHeaders.Count <= 0) Then Return False

            If Me.m_RowGCHeaders.Count > Me.m_MaxOLAPColumnsToView Then
                Dim sDescription As String = Me.GetCaptionByKey("GridOLAPErrorTooManyRows")
                ErrorMessage = sDescription.Replace("[{MaxOLAPRowsToView}]", CStr(Me.m_MaxOLAPColumnsToView))
                Return False
            End If

            If Me.m_ColGCHeaders.Count > Me.m_MaxOLAPColumnsToView Then
                Dim sDescription As String = Me.GetCaptionByKey("GridOLAPErrorTooManyColumns")
                ErrorMessage = sDescription.Replace("[{MaxOLAPColumnsToView}]", CStr(Me.m_MaxOLAPColumnsToView))
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Pads the cube result with empty combinations, but only when some row or column group header
    ''' has a filter that shows empty values. It then adds every combination of filter values and
    ''' existing values that is not already in the table.
    ''' </summary>
    Private Sub CubeCompleteTable()
        Try
            Dim GrdHeadersList(1) As Grid.TGHeaders
            GrdHeadersList(0) = Me.m_RowGCHeaders
            GrdHeadersList(1) = Me.m_ColGCHeaders

            Dim NoDimensionsBound As Boolean = False
            For Counter As Integer = 0 To GrdHeadersList.GetUpperBound(0)
                For HeaderCounter As Integer = 0 To GrdHeadersList(Counter).Count - 1
                    Dim grdHeader As Grid.TGHeaders.TGHeader = GrdHeadersList(Counter).Item(HeaderCounter)
                    If Not grdHeader.m_ColumnsFilter Is Nothing AndAlso grdHeader.m_ColumnsFilter.ShowEmptyValues Then
                        NoDimensionsBound = True
                        Exit For
                    End If
                Next
            Next

            If Not NoDimensionsBound Then Exit Sub
            Dim ColumnIndexes As New Collections.Hashtable
            Dim AllGroups As New ArrayList
            Dim AddMissingValues As New ArrayList
            For Counter As Integer = 0 To GrdHeadersList.GetUpperBound(0)
                For HeaderCounter As Integer = 0 To GrdHeadersList(Counter).Count - 1
                    Dim GrdHeader As Grid.TGHeaders.TGHeader = GrdHeadersList(Counter).Item(HeaderCounter)
                    Dim TranslateIndex As Integer = Me.m_Table.Columns.Column(GrdHeader.FieldName).Index
                    ' ColumnIndexes collects each involved column, plus the translated column when
                    ' the header has a translation, once each. These are the columns compared
                    ' against existing rows.
                    If Not ColumnIndexes.ContainsKey(GrdHeader.m_FieldIndex) Then
                        ColumnIndexes.Add(GrdHeader.m_FieldIndex, GrdHeader.m_FieldIndex)
                    End If
                    If GrdHeader.Translation <> "" Then
                        If Not ColumnIndexes.ContainsKey(TranslateIndex) Then
                            ColumnIndexes.Add(TranslateIndex, TranslateIndex)
                        End If
                    End If
                    ' Headers without an "empty values" filter contribute the distinct values
                    ' already in the table, with duplicates removed by the value under FieldName.
                    ' Headers with such a filter contribute every value from their filter, whether
                    ' the data contains it or not.
                    If GrdHeader.m_ColumnsFilter Is Nothing OrElse Not GrdHeader.m_ColumnsFilter.ShowEmptyValues Then
                        Dim Inserted As New Collections.Hashtable
                        Dim groups As New ArrayList
                        For cntr As Integer = 0 To Me.m_Table.RowCount - 1
                            Dim value As Object = Me.m_Table.GetValue(cntr, GrdHeader.FieldName)
                            If Not Inserted.ContainsKey(value) Then
                                Inserted.Add(value, value)
                                Dim Group As New Collections.Hashtable
                                Group.Add(GrdHeader.m_FieldIndex, Me.m_Table.GetValue(cntr, GrdHeader.m_FieldIndex))
                                If GrdHeader.Translation <> "" Then
                                    Group.Add(TranslateIndex, value)
                                End If
                                groups.Add(Group)
                            End If
                        Next
                        If groups.Count > 0 Then AllGroups.Add(groups)
                    Else
                        Dim Values As Grid.Filters.ColumnFilter.ColumnValue() = GrdHeader.m_ColumnsFilter.GetValues(True)
                        Dim groups As New ArrayList
                        For valuescntr As Integer = 0 To Values.GetUpperBound(0)
                            Dim Group As New Collections.Hashtable
                            Group.Add(GrdHeader.m_FieldIndex, Values(valuescntr).Caption)
                            If GrdHeader.Translation <> "" Then
                                Group.Add(TranslateIndex, Values(valuescntr).ID)
                            End If
                            groups.Add(Group)
                        Next
                        If groups.Count > 0 Then AddMissingValues.Add(groups)
                    End If
                Next
            Next

            ' Filter-driven groups come first and the data-driven ones follow. Example: filters
            ' with 3 and 2 values and one other header with 4 distinct values give 3 × 2 × 4 = 24
            ' candidate rows.
            If AddMissingValues.Count > 0 Then
                AddMissingValues.AddRange(AllGroups)

                ' Snapshot of the existing rows' values, made before any row is added, so that
                ' candidates are compared only with real data.
                Dim Rows As New ArrayList
                For Row As Integer = 0 To Me.m_Table.RowCount - 1
                    Dim NewRow As New ArrayList
                    Dim enu As Collections.IEnumerator = ColumnIndexes.Keys.GetEnumerator
                    While enu.MoveNext
                        Dim col As OblaTec.BW2Browser.Tools.Column = Me.m_Table.Columns.Column(CInt(ColumnIndexes(enu.Current)))
                        NewRow.Add(Me.m_Table.GetValue(Row, col.Index))
                        If col.IsTranslated Then
                            NewRow.Add(Me.m_Table.GetValue(Row, col.TranslatedFrom))
                        End If
                    End While
                    Rows.Add(NewRow)
                Next

                Me.CubeAddMissingValues(AddMissingValues, 0, Nothing, Rows)
            End If
        Catch ex As System.Exception
            Me.TraceError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Recursively forms the cartesian product of Columns: each level clones the partial row and
    ''' appends one group per value. When From passes the last column, the groups are merged into
    ''' one column-to-value map and a row is added unless it matches remembered data.
    ''' </summary>
    Private Sub CubeAddMissingValues(ByVal Columns As ArrayList, ByVal From As Integer, ByVal Row As ArrayList, ByVal RememberedData As ArrayList)
        If Row Is Nothing Then Row = New ArrayList
        If From >= Columns.Count Then
            Dim NewRowDuplicateColumnsCheck As New Collections.Hashtable
            For cntr As Integer = 0 To Row.Count - 1
                Dim ht As Collections.Hashtable = CType(Row(cntr), Collections.Hashtable)
                Dim Enu As Collections.IEnumerator = ht.Keys.GetEnumerator
                While Enu.MoveNext
                    ' Add throws if two groups name the same column; CubeCompleteTable catches and
                    ' traces that exception.
                    NewRowDuplicateColumnsCheck.Add(CInt(Enu.Current), ht(Enu.Current))
                End While
            Next

            Dim InsertData As Boolean = True
            ' A remembered row counts as a match when each value of the candidate occurs somewhere
            ' in it and the count equals its length. Example: stored {"2020","North"} against
            ' candidate values {"2020","North"} gives 2 = 2, so no row is added.
            For cntr As Integer = 0 To RememberedData.Count - 1
                Dim positionCntr As Integer = 0
                Dim ColumnData As ArrayList = CType(RememberedData(cntr), ArrayList)
                Dim Enu As Collections.IEnumerator = NewRowDuplicateColumnsCheck.Keys.GetEnumerator
                While Enu.MoveNext
                    Dim value As Object = NewRowDuplicateColumnsCheck(Enu.Current)
                    If ColumnData.Contains(value) Then positionCntr += 1
                End While

                If positionCntr = ColumnData.Count Then
                    InsertData = False
                    Exit For
                End If
            Next

            If InsertData Then
                Me.m_Table.Rows.Add(1)
                Dim Enu As Collections.IEnumerator = NewRowDuplicateColumnsCheck.Keys.GetEnumerator
                While Enu.MoveNext
                    Me.m_Table.SetValue(Me.m_Table.RowCount - 1, CInt(Enu.Current), NewRowDuplicateColumnsCheck(Enu.Current))
                End While
                Exit Sub
            End If
        Else
            Dim Column As ArrayList = CType(Columns(From), ArrayList)
            ' Each branch clones the parent's partial row, so sibling values do not pile up in one
            ' shared list.
            Dim CopyRow As ArrayList = Row
            For cntr As Integer = 0 To Column.Count - 1
                Row = CType(CopyRow.Clone, ArrayList)
                Row.Add(CType(Column(cntr), Collections.Hashtable))
                Me.CubeAddMissingValues(Columns, From + 1, Row, RememberedData)
            Next
        End If
    End Sub
End Class
End Namespace
