' Handles the tree grid's sort settings and walks its row-node tree to find rows. SetSortHeader
' handles clicks on column headers and on row or column group headers; it changes sort numbers and
' directions, then rebuilds the nodes, layout and chart. SetSortColumns turns the column headers'
' sort numbers, plus any ORDER BY text in m_SQLOrderBy, into m_Table.SortIndexes, with ORDER BY
' columns first. CheckSortAs tests each sort-as data type against the table values before use. The
' navigation functions start from node 0, whose children are the top-level nodes, and treat an
' index of 0 or less as the end. They skip nodes with no data row, rows that cannot be selected
' and, in Outlook style, nodes at level 1 or above.
Imports OblaTec.BW2Browser.Controls.Grid
Imports OblaTec.BW2Global.DesignedComponents
Imports System.Drawing.Drawing2D
Imports OblaTec.BW2Browser.Tools
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports OblaTec.BW2Browser.Forms
Imports System.Collections.Generic
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Objects
Imports OblaTec.BW2Browser.ApplicationInterfaces
Imports System.IO
Imports OblaTec.BW2Browser.Interfaces
Imports OblaTec.BW2Browser.Events
Imports OblaTec.BW2Browser.EventArgs
Imports System.Drawing.Printing

Namespace Controls


    Partial Public Class TreeGrid
        Inherits Control

#Region "Format of this file"
#Region "Component specific"
#Region "Properties"
#Region "Private moverelated"
        ''' <summary>
        ''' Plain column headers cycle ascending, descending, then off; headers from ORDER BY cycle
        ''' only between ascending and descending. For an unsorted header, a left click clears all
        ''' other sorts and makes it key 1. A right click appends it after the highest key: with
        ''' keys 1 and 2 in use, it becomes 3. Other buttons do nothing. Group headers only toggle
        ''' direction, and only on a left click with SortEnabled; the change is also copied to the
        ''' chart axis with the same index.
        ''' </summary>
        Private Sub SetSortHeader(ByVal Mhs As MoveHeaderStruct, ByVal Buttons As MouseButtons, Optional ByVal OverrideSQLOrder As Boolean = True)
            If Mhs.Source = HeaderSources.Columns Then
                If Mhs.Header.m_SortIndex > 0 OrElse Mhs.Header.m_SortFromOrderBy Then
                    If Mhs.Header.m_SortDesc Then
                        Mhs.Header.m_SortDesc = False
                        ' Setting the sort index to 0 is what makes a plain header unsorted; an
                        ' ORDER BY header keeps its index, so it never leaves the sort.
                        If Not Mhs.Header.m_SortFromOrderBy Then Mhs.Header.m_SortIndex = 0
                    Else
                        Mhs.Header.m_SortDesc = True
                    End If
                    ' SetNodes rebuilds the nodes in the new order, so layout, scroll position and
                    ' paint must follow in this order.
                    SetNodes(OverrideSQLOrder)
                    OnResize(Position, Size)
                    ScrollToSelection()
                    Refresh()
                Else
                    Dim Done As Boolean = False
                    If Buttons = MouseButtons.Left Then
                        ClearSortColumns(m_ColumnHeaders)
                        Mhs.Header.m_SortIndex = 1
                        Done = True
                    ElseIf Buttons = MouseButtons.Right Then
                        Dim MaxSort As Integer = 0
                        For Idx As Integer = 0 To m_ColumnHeaders.Count - 1
                            MaxSort = Math.Max(m_ColumnHeaders(Idx).m_SortIndex, MaxSort)
                        Next
                        Mhs.Header.m_SortIndex = MaxSort + 1
                        Done = True
                    End If
                    If Done Then
                        Mhs.Header.m_SortDesc = False
                        SetNodes(OverrideSQLOrder)
                        OnResize(Position, Size)
                        ScrollToSelection()
                        Refresh()
                    End If
                End If
            ElseIf (Buttons = MouseButtons.Left) AndAlso SortEnabled Then
                ' For group headers the direction lives on the header and is copied into the node
                ' collection, which holds the level's sort state.
                Mhs.Header.m_SortDesc = Not Mhs.Header.m_SortDesc
                If Mhs.Source = HeaderSources.ColGC Then
                    m_ColNodes.SetSortDesc(Mhs.Header.Index, Mhs.Header.m_SortDesc)
                    ArrangeColumns()
                    Refresh()
                    If IsInChartMode() Then
                        m_Chart.Series(0).ColumnsValueAxis(Mhs.Header.Index).m_SortDescending = Mhs.Header.m_SortDesc
                        m_Chart.RefreshDataLocal()
                    End If
                ElseIf Mhs.Source = HeaderSources.RowGC Then
                    m_RowNodes.SetSortDesc(Mhs.Header.Index, Mhs.Header.m_SortDesc)
                    ArrangeRows()
                    Refresh()
                    If IsInChartMode() Then
                        m_Chart.Series(0).ColumnsCategoryAxis(Mhs.Header.Index).m_SortDescending = Mhs.Header.m_SortDesc
                        m_Chart.RefreshDataLocal()
                    End If
                End If
            End If
        End Sub
#End Region


#End Region

#Region "Privates"

#Region "Sort subs"

        ''' <summary>
        ''' Resets the sort number and direction of every header; a null or empty collection is
        ''' ignored.
        ''' </summary>
        Private Sub ClearSortColumns(ByVal Headers As TGHeaders)
            If (Headers IsNot Nothing) AndAlso (Headers.Count > 0) Then
                For Idx As Integer = 0 To Headers.Count - 1
                    Headers(Idx).m_SortIndex = 0
                    Headers(Idx).m_SortDesc = False
                Next
            End If
        End Sub

        ''' <summary>
        ''' Gives the pixel width kept for the sort sign. It is 0 when no sign is drawn, and
        ''' otherwise at least 13. When the sort number is drawn, the width is m_SizeRegion plus the
        ''' number's text width plus 2. For example, with m_SizeRegion 9 and a text width of 6, the
        ''' result is 17. With sort index 0, the result falls back to 13.
        ''' </summary>
        Private Function GetSortRegionWidth(ByVal h As TGHeaders.TGHeader, ByVal DrawSort As Boolean, ByVal DrawSortIndex As Boolean) As Integer
            Dim Result As Integer = 0
            If DrawSort Then
                If DrawSortIndex AndAlso (h.m_SortIndex > 0) Then
                    Dim ts As Integer = GetTextWidth(m_SortSignFont, h.m_SortIndex)
                    Result = m_SizeRegion + ts + 2
                End If
                Result = Math.Max(13, Result)
            End If
            Return Result
        End Function

        ''' <summary>
        ''' Parses m_SQLOrderBy into a list keyed by column name, where each entry holds its
        ''' position in the clause and its direction. For example, "Name desc, Id" gives Name at
        ''' position 0 descending and Id at position 1 ascending. The list is empty when the clause
        ''' is empty or OverrideSQLOrder is True.
        ''' </summary>
        Private Function GetOrderByColumns(Optional ByVal OverrideSQLOrder As Boolean = True) As SortedList
            Dim AlreadySorted As New SortedList
            Dim Result As SortedList
            If (m_SQLOrderBy = "") OrElse OverrideSQLOrder Then
                Result = AlreadySorted
            Else
                Try
                    Dim maa() As String = Split(m_SQLOrderBy, ",", , CompareMethod.Text)
                    For Idx As Integer = 0 To maa.GetUpperBound(0)
                        Dim s As String = Control.TrimString(maa(Idx))
                        ' The leading space keeps a column name that merely contains the letters
                        ' from matching; " desc" is checked first, and the text before the marker
                        ' becomes the key.
                        Dim ba As Integer = s.IndexOf(" asc", StringComparison.InvariantCultureIgnoreCase)
                        Dim desc As Integer = s.IndexOf(" desc", StringComparison.InvariantCultureIgnoreCase)
                        If desc > -1 Then
                            s = s.Substring(0, desc)
                        ElseIf ba > -1 Then
                            s = s.Substring(0, ba)
                        End If
                        Dim oi As OrderByInfo
                        oi.m_ColumnName = s
                        oi.m_Pos = Idx
                        If desc > -1 Then
                            oi.m_Direction = OrderByDirection.DESC
                        Else
                            oi.m_Direction = OrderByDirection.ASC
                        End If
                        ' SortedList.Add throws on a repeated column name. The Catch then clears
                        ' the list, so the whole ORDER BY clause is ignored rather than half
                        ' applied.
                        AlreadySorted.Add(s, oi)
                    Next
                Catch ex As Exception
                    TraceError(ex)
                    AlreadySorted.Clear()
                End Try
                Result = AlreadySorted
            End If
            Return Result
        End Function
        ''' <summary>
        ''' Checks the header's sort-as type against every table value in its column by trial
        ''' conversion. On the first failure it lowers the type to asNormal (no translated name) or
        ''' asString and returns True. It returns False for asNormal, asString, asNumber without a
        ''' translated name, and when every value converts.
        ''' </summary>
        Private Function CheckSortAs(ByVal Header As TGHeaders.TGHeader) As Boolean
            If Header.m_SortAsDatatype = SortAsDataTypes.asNormal OrElse Header.m_SortAsDatatype = SortAsDataTypes.asString Then
                Return False
            End If
            If Header.m_TranslatedName = "" AndAlso Header.m_SortAsDatatype = SortAsDataTypes.asNumber Then Return False
            Try
                Dim Idx As Integer = Header.m_FieldIndex
                ' Headers with a translation prefix, or with no translation, read their data from
                ' the table column named by FieldName, not from m_FieldIndex.
                If Header.m_TranslationPrefix <> "" OrElse Header.Translation = "" Then Idx = m_Table.Columns.Column(Header.FieldName).Index
                For k As Integer = 0 To m_Table.RowCount - 1
                    Select Case Header.m_SortAsDatatype
                        Case SortAsDataTypes.asNumber
                            ' The converted values are thrown away; only a conversion that throws
                            ' matters, because it sends control to the Catch that lowers the type.
                            Dim d = CDbl(m_Table.GetValue(k, Idx))
                        Case SortAsDataTypes.asDate
                            Dim S = CStr(m_Table.GetValue(k, Idx))
                            ' Empty strings are skipped, so blank dates do not lower an asDate
                            ' column.
                            If S <> "" Then
                                Dim da = CDate(S)
                            End If
                    End Select
                Next
            Catch ex As Exception
                If Header.m_TranslatedName = "" Then
                    Header.m_SortAsDatatype = SortAsDataTypes.asNormal
                Else
                    Header.m_SortAsDatatype = SortAsDataTypes.asString
                End If
                Return True
            End Try
        End Function

        ''' <summary>
        ''' Builds the table sort from the ORDER BY clause alone, in clause order, ignoring the
        ''' header settings. The SortedList is ordered by name, so m_Pos puts each entry back into
        ''' its clause slot. An empty clause gives an empty array, and Sort runs with no keys.
        ''' </summary>
        Private Sub SetSortOrderByColumns()
            Dim sl As SortedList = GetOrderByColumns(False)
            m_Table.SortIndexes.Clear()
            Dim ob(sl.Count - 1) As OrderByInfo
            For Idx As Integer = 0 To sl.Count - 1
                Dim oi As OrderByInfo = CType(sl.GetByIndex(Idx), OrderByInfo)
                ob(oi.m_Pos) = oi
            Next
            For Idx As Integer = 0 To ob.GetUpperBound(0)
                ' The column indexer is used as a test of whether the table has that column;
                ' clause names the table lacks are left out.
                If m_Table.Columns(ob(Idx).m_ColumnName) Then
                    m_Table.SortIndexes.Add(ob(Idx).m_ColumnName, ob(Idx).m_Direction = OrderByDirection.DESC, SortAsDataTypes.asNormal)
                End If
            Next
            m_Table.SortIndexes.Sort()

        End Sub

        ''' <summary>
        ''' Each node collection is paired with the header collection at the same array index, so
        ''' both arrays must have the same bounds. For every level, this fills the sort direction
        ''' and the data type the node sort compares by. The data type comes from the sort-as type
        ''' first, then from the header's own type, or from the translation format's cache type when
        ''' the header is translated.
        ''' </summary>
        Private Sub SortNodes(ByVal Nodes() As TGNodes, ByVal GC() As TGHeaders)

            For nIdx As Integer = 0 To Nodes.GetUpperBound(0)
                ReDim Nodes(nIdx).m_LevelSortDescs(GC(nIdx).Count - 1)
                ReDim Nodes(nIdx).m_LevelDataTypes(GC(nIdx).Count - 1)
                For Idx As Integer = 0 To GC(nIdx).Count - 1
                    Dim h As TGHeaders.TGHeader = GC(nIdx)(Idx)
                    Nodes(nIdx).m_LevelSortDescs(Idx) = h.m_SortDesc
                    ' Runs first because it may lower m_SortAsDatatype, and the Select below reads
                    ' the result.
                    CheckSortAs(h)
                    Select Case h.m_SortAsDatatype
                        Case SortAsDataTypes.asString
                            Nodes(nIdx).m_LevelDataTypes(Idx) = BW2Global.DataTypeEnum.tString
                        Case SortAsDataTypes.asNumber
                            Nodes(nIdx).m_LevelDataTypes(Idx) = BW2Global.DataTypeEnum.tDecimal
                        Case SortAsDataTypes.asDate
                            Nodes(nIdx).m_LevelDataTypes(Idx) = BW2Global.DataTypeEnum.tDate
                        Case Else
                            If h.Translation = "" Then
                                If h.m_DataType = BW2Global.DataTypeEnum.tDecimal Then
                                    Nodes(nIdx).m_LevelDataTypes(Idx) = BW2Global.DataTypeEnum.tDecimal
                                Else
                                    Nodes(nIdx).m_LevelDataTypes(Idx) = h.m_DataType
                                End If
                            Else
                                Nodes(nIdx).m_LevelDataTypes(Idx) = GetCachePropertyDatatype(h.m_TranslateFormat)
                            End If
                    End Select

                Next
                ' OLAP style passes the full level count to Sort, while other styles pass one
                ' less.
                If m_Style = StyleTypes.OLAP Then
                    Nodes(nIdx).Sort(GC(nIdx).Count)
                Else
                    Nodes(nIdx).Sort(GC(nIdx).Count - 1)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Acts only on the first header that sorts, or that comes from ORDER BY when
        ''' ShowSortSignForOrderByColumn is set. That header's type is checked, and the table sort
        ''' is rebuilt once. If no header qualifies, m_Table.SortIndexes is left as it was.
        ''' </summary>
        Private Sub SortColumns(ByVal ShowSortSignForOrderByColumn As Boolean, Optional ByVal OverrideSQLOrder As Boolean = True)
            For Idx As Integer = 0 To m_ColumnHeaders.Count - 1
                Dim Header As TGHeaders.TGHeader = m_ColumnHeaders(Idx)
                If (Header.m_SortIndex > 0) OrElse (ShowSortSignForOrderByColumn AndAlso Header.m_SortFromOrderBy) Then
                    CheckSortAs(Header)
                    SetSortColumns(OverrideSQLOrder)
                    Exit For
                End If
            Next
        End Sub

        ''' <summary>
        ''' Builds m_Table.SortIndexes from ORDER BY columns and user sort numbers. HeadersIdx maps
        ''' a 1-based sort position to a header index plus 1, with 0 marking an empty slot. Empty
        ''' slots are then closed up and the user numbers renumbered. For example, with one ORDER BY
        ''' header and user indexes 2 and 4, the user headers land in slots 3 and 5. Slots 2 and 4
        ''' stay empty, so the user headers are renumbered to 1 and 2. Any exception clears both the
        ''' table sort and every header.
        ''' </summary>
        Private Sub SetSortColumns(Optional ByVal OverrideSQLOrder As Boolean = True)
            Try
                m_Table.SortIndexes.Clear()
                Dim OrderByColumns As SortedList = GetOrderByColumns(OverrideSQLOrder)
                ' Holds slots 0 to Count, with slot 0 unused. A position past Count throws and
                ' ends in the Catch below, which clears all sorting.
                Dim HeadersIdx(m_ColumnHeaders.Count) As Integer
                Dim MaxSortNo As Integer = 0
                Dim AlreadySortedCount As Integer = 0
                If OrderByColumns.Count > 0 Then
                    Dim OrderByIdx As Integer = 1
                    For Idx As Integer = 0 To m_ColumnHeaders.Count - 1
                        ' ORDER BY columns take slots 1 to k in header order, not clause order.
                        If OrderByColumns.ContainsKey(m_ColumnHeaders(Idx).FieldName) Then
                            HeadersIdx(OrderByIdx) = Idx + 1
                            OrderByIdx += 1
                            MaxSortNo += 1
                            AlreadySortedCount += 1
                        End If
                    Next
                End If
                For Idx As Integer = 0 To m_ColumnHeaders.Count - 1
                    Dim Header As TGHeaders.TGHeader = m_ColumnHeaders(Idx)
                    If Header.m_SortIndex > 0 AndAlso (Not OrderByColumns.ContainsKey(Header.FieldName)) Then
                        ' User sort numbers are shifted past the k ORDER BY slots. When two
                        ' headers map to the same slot, the later header loses its sort and the
                        ' clash is traced.
                        Dim HSi As Integer = Header.m_SortIndex + AlreadySortedCount
                        If HeadersIdx(HSi) = 0 Then
                            MaxSortNo = Math.Max(MaxSortNo, HSi)
                            HeadersIdx(HSi) = Idx + 1
                        Else
                            Header.m_SortIndex = 0
                            Header.m_SortDesc = False
                            m_Portal.Trace.BW2Trace(New Exception("Duplicate sortindex " & HSi.ToString & " at column " & Header.Caption), Me)
                        End If
                    End If
                Next
                ' nOffset counts the empty or unusable slots seen so far. Each later user header's
                ' m_SortIndex is lowered by it, so the shown numbers stay consecutive.
                Dim nOffset As Integer = 0
                For Idx As Integer = 1 To MaxSortNo
                    If HeadersIdx(Idx) = 0 Then
                        nOffset += 1
                    Else
                        Dim Header As TGHeaders.TGHeader = m_ColumnHeaders(HeadersIdx(Idx) - 1)
                        Dim IsOrderby As Boolean = OrderByColumns.ContainsKey(Header.FieldName)
                        With Header
                            Dim DoDescSort As Boolean = .m_SortDesc

                            ' Columns read by name with a special sort-as type are added through a
                            ' name lookup. A missing column counts as a gap, and Continue For
                            ' skips the field-index path.
                            If (.m_TranslationPrefix <> "") OrElse (.Translation = "") Then
                                If Not .m_SortAsDatatype = SortAsDataTypes.asNormal Then
                                    If m_Table.Columns(.FieldName) Then
                                        If Not IsOrderby Then
                                            ' ORDER BY headers keep their index, because their
                                            ' slot does not come from a user number.
                                            .m_SortIndex -= nOffset
                                        End If
                                        m_Table.SortIndexes.Add(m_Table.Columns.Column(.FieldName).Index, DoDescSort, .m_SortAsDatatype)
                                    Else
                                        nOffset += 1
                                    End If
                                    Continue For
                                End If
                            End If

                            ' Other headers need m_FieldIndex inside the table's columns;
                            ' otherwise the slot counts as a gap.
                            If .m_FieldIndex >= 0 AndAlso .m_FieldIndex < m_Table.Columns.Count Then


                                If Not IsOrderby Then
                                    .m_SortIndex -= nOffset
                                End If
                                m_Table.SortIndexes.Add(.m_FieldIndex, DoDescSort, .m_SortAsDatatype)
                                ' A postfix column is added straight after its header as a second
                                ' key with the same direction; a failure there is ignored and does
                                ' not undo the sort.
                                Dim psec = .PostfixColumn
                                If Not psec Is Nothing Then
                                    If psec.m_FieldIndex >= 0 Then
                                        Try
                                            m_Table.SortIndexes.Add(psec.m_FieldIndex, DoDescSort, psec.m_SortAsDatatype)
                                        Catch
                                        End Try
                                    End If

                                End If
                            Else
                                nOffset += 1
                            End If
                        End With
                    End If
                Next



                ' The ID column is added ascending as a final tie-breaker. This happens only when
                ' user keys go beyond the ORDER BY ones, the ID column is not in ORDER BY, and it
                ' is not already a key.
                If m_Table.Columns(Me.IDColumn) Then
                    If (m_Table.SortIndexes.Count > AlreadySortedCount) AndAlso Not OrderByColumns.ContainsKey(Me.IDColumn) Then
                        Dim nidx As Integer = m_Table.Columns.Column(Me.IDColumn).Index
                        If Not m_Table.SortIndexes.Exists(nidx) Then
                            m_Table.SortIndexes.Add(nidx, False, SortAsDataTypes.asNumber)
                        End If
                    End If
                End If
                m_Table.SortIndexes.Sort()
            Catch ex As Exception
                m_Table.SortIndexes.Clear()
                ClearSortColumns(m_ColumnHeaders)
            End Try
        End Sub

#End Region
#End Region

#Region "Methods"
#Region "Various"


        ''' <summary>
        ''' Compares the ID value of the table row linked to node m_LastRowNodeIndex with ID. It
        ''' returns False when the ID column is missing, the node index is out of range, or the node
        ''' has no valid row.
        ''' </summary>
        Private Function IsLastRow(ByVal ID As Long) As Boolean

            Dim IDColName As String = IDColumn
            If m_Table.Columns(IDColName) Then
                If (m_LastRowNodeIndex >= 0) AndAlso (m_LastRowNodeIndex < m_RowNodes.Count) Then
                    Dim rowno As Integer = m_RowNodes(m_LastRowNodeIndex).DataLink
                    If (rowno >= 0) AndAlso (rowno < m_Table.RowCount) Then
                        Return CLng(m_Table.GetValue(rowno, IDColName)) = ID
                    End If
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Walks depth first from the first top-level node: first child, then next sibling, then
        ''' the parent's next sibling. It stops at the first node that has a data row and can be
        ''' selected. With RespectExpanded, collapsed nodes are passed by through NextHierarchal
        ''' instead of being entered. With Expand, each node passed is expanded. It returns -1 for
        ''' an empty tree.
        ''' </summary>
        Private Function GetFirstNodeIndex(Optional ByVal RespectExpanded As Boolean = False, Optional ByVal Expand As Boolean = False) As Integer
            Dim rn = m_RowNodes(0)
            If rn.ChildCount <= 0 Then Return -1

            Dim IsOutlook As Boolean = IsOutlookStyle()
            Dim nodeindex As Integer = rn.Children(0)
            Dim NotOK As Boolean
            ' Node 0 is the root, so an index of 0 or less means the walk has ended and is taken
            ' as the result.
            If nodeindex > 0 Then
                NotOK = ((IsOutlook AndAlso (m_RowNodes(nodeindex).Level <= 1)) OrElse (m_RowNodes(nodeindex).DataLink < 0) OrElse (Not IsRowSelectable(m_RowNodes(nodeindex).DataLink)))
            Else
                NotOK = False
            End If
            Do Until Not NotOK
                If (Not RespectExpanded) OrElse m_RowNodes(nodeindex).Expanded Then
                    If Expand Then ExpandIndex(m_RowNodes, nodeindex)
                    If m_RowNodes(nodeindex).ChildCount > 0 Then
                        nodeindex = m_RowNodes(nodeindex).Children(0)
                    Else
                        Dim SiblingIndex = m_RowNodes(nodeindex).GetNextIndex
                        If SiblingIndex > 0 Then
                            nodeindex = SiblingIndex
                        Else
                            ' Only one level is climbed. When the parent has no next sibling, the
                            ' loop ends and returns the current node even though it did not
                            ' qualify.
                            Dim ParentIndex = m_RowNodes(nodeindex).ParentIndex
                            If ParentIndex <= 0 Then Exit Do
                            Dim ParentSiblingIndex = m_RowNodes(ParentIndex).GetNextIndex
                            If ParentSiblingIndex <= 0 Then Exit Do
                            nodeindex = ParentSiblingIndex
                        End If
                    End If
                Else
                    nodeindex = m_RowNodes(nodeindex).NextHierarchal(RespectExpanded)
                End If
                If nodeindex > 0 Then
                    NotOK = (IsOutlook AndAlso (m_RowNodes(nodeindex).Level <= 1)) OrElse (m_RowNodes(nodeindex).DataLink < 0) OrElse (Not IsRowSelectable(m_RowNodes(nodeindex).DataLink))
                Else
                    NotOK = False
                End If
            Loop
            Return nodeindex
        End Function

        ''' <summary>
        ''' Goes down along last children to a leaf, then steps back with PrevHierarchal until it
        ''' finds a leaf that qualifies. Only leaves are accepted here, unlike GetFirstNodeIndex,
        ''' which accepts any qualifying node.
        ''' </summary>
        Private Function GetLastNodeIndex(Optional ByVal RespectExpanded As Boolean = False, Optional ByVal Expand As Boolean = False) As Integer
            Dim rn = m_RowNodes(0)
            If rn.ChildCount <= 0 Then Return -1
            Dim IsOutlook As Boolean = IsOutlookStyle()
            Dim nodeindex As Integer = rn.Children(rn.ChildCount - 1)

            ' The start node qualifies only if it is a leaf with a selectable data row and, in
            ' Outlook style, sits below level 1.
            Dim NotOK = Not ((m_RowNodes(nodeindex).ChildCount = 0) AndAlso ((Not IsOutlook) OrElse (m_RowNodes(nodeindex).Level > 1)) AndAlso (m_RowNodes(nodeindex).DataLink >= 0) AndAlso IsRowSelectable(m_RowNodes(nodeindex).DataLink))
            ' Once stepping back, a parent reached from its first child is not entered again.
            Dim Back As Boolean = False
            Do Until Not NotOK
                ' It goes down only before the first step back, and with RespectExpanded only into
                ' expanded nodes.
                If (Not Back) AndAlso ((Not RespectExpanded) OrElse m_RowNodes(nodeindex).Expanded) Then

                    If Expand Then ExpandIndex(m_RowNodes, nodeindex)
                    If m_RowNodes(nodeindex).ChildCount <= 0 Then
                        nodeindex = m_RowNodes(nodeindex).PrevHierarchal(RespectExpanded)
                        Back = True
                    Else
                        nodeindex = m_RowNodes(nodeindex).Children(m_RowNodes(nodeindex).ChildCount - 1)
                    End If
                Else
                    nodeindex = m_RowNodes(nodeindex).PrevHierarchal(RespectExpanded)
                    Back = True
                End If
                ' No leaf qualifies: like GetFirstNodeIndex, the last node visited is returned.
                If nodeindex <= 0 Then Return rn.Children(0)
                If m_RowNodes(nodeindex).ChildCount = 0 Then
                    NotOK = Not (((Not IsOutlook) OrElse (m_RowNodes(nodeindex).Level > 1)) AndAlso (m_RowNodes(nodeindex).DataLink >= 0) AndAlso IsRowSelectable(m_RowNodes(nodeindex).DataLink))
                Else
                    NotOK = True
                End If
            Loop
            Return nodeindex
        End Function

        ''' <summary>
        ''' Follows last children from the root to the deepest last node, ignoring expansion and
        ''' selection. It returns 0, the root, when the tree is empty.
        ''' </summary>
        Private Function GetLastNodeIndex(ByVal Nodes As TGNodes) As Integer
            Dim Result As Integer = 0
            Do Until Nodes(Result).ChildCount <= 0
                Result = Nodes(Result).Children(Nodes(Result).ChildCount - 1)
            Loop
            Return Result
        End Function

        ''' <summary>
        ''' Moves forward with NextHierarchal from FromNodeIndex until a qualifying node or the end.
        ''' ScrollAdder gains the Size of every node passed, so the caller can shift the scroll
        ''' offset. For example, if an unselectable start node of size 20 is followed by a good
        ''' node, ScrollAdder grows by 20. A start index of 0 or less is returned unchanged.
        ''' </summary>
        Private Function GetNextNodeIndex(ByVal FromNodeIndex As Integer, ByVal RespectExpanded As Boolean, Optional ByRef ScrollAdder As Integer = 0) As Integer
            Dim IsOutlook As Boolean = IsOutlookStyle()
            Dim NotOK As Boolean
            If FromNodeIndex > 0 Then
                NotOK = ((IsOutlook AndAlso (m_RowNodes(FromNodeIndex).Level <= 1)) OrElse (m_RowNodes(FromNodeIndex).DataLink < 0) OrElse (Not IsRowSelectable(m_RowNodes(FromNodeIndex).DataLink)))
            Else
                NotOK = False
            End If
            Do Until Not NotOK
                ScrollAdder += m_RowNodes(FromNodeIndex).Size
                FromNodeIndex = m_RowNodes(FromNodeIndex).NextHierarchal(RespectExpanded)
                If FromNodeIndex > 0 Then
                    NotOK = (IsOutlook AndAlso (m_RowNodes(FromNodeIndex).Level <= 1)) OrElse (m_RowNodes(FromNodeIndex).DataLink < 0) OrElse (Not IsRowSelectable(m_RowNodes(FromNodeIndex).DataLink))
                Else
                    NotOK = False
                End If
            Loop
            Return FromNodeIndex
        End Function

        ''' <summary>
        ''' Mirrors GetNextNodeIndex going backward, and subtracts the sizes of the nodes passed
        ''' from ScrollAdder.
        ''' </summary>
        Private Function GetPreviousNodeIndex(ByVal FromNodeIndex As Integer, ByVal RespectExpanded As Boolean, Optional ByRef ScrollAdder As Integer = 0) As Integer
            Dim IsOutlook As Boolean = IsOutlookStyle()
            Dim NotOK As Boolean
            If FromNodeIndex > 0 Then
                NotOK = ((IsOutlook AndAlso (m_RowNodes(FromNodeIndex).Level <= 1)) OrElse (m_RowNodes(FromNodeIndex).DataLink < 0) OrElse (Not IsRowSelectable(m_RowNodes(FromNodeIndex).DataLink)))
            Else
                NotOK = False
            End If
            Do Until Not NotOK
                ScrollAdder -= m_RowNodes(FromNodeIndex).Size
                FromNodeIndex = m_RowNodes(FromNodeIndex).PrevHierarchal(RespectExpanded)
                If FromNodeIndex > 0 Then
                    NotOK = ((IsOutlook AndAlso (m_RowNodes(FromNodeIndex).Level <= 1)) OrElse (m_RowNodes(FromNodeIndex).DataLink < 0) OrElse (Not IsRowSelectable(m_RowNodes(FromNodeIndex).DataLink)))
                Else
                    NotOK = False
                End If
            Loop
            Return FromNodeIndex
        End Function

        ''' <summary>
        ''' Returns True when the node is a leaf or none of its direct children has children,
        ''' meaning its children are the deepest level. Grandchildren are not looked at.
        ''' </summary>
        Private Function IsLastNodeWithChildren(ByVal Nodes As TGNodes, ByVal NodeIndex As Integer) As Boolean

            If Nodes(NodeIndex).ChildCount <= 0 Then
                Return True
            Else
                For Idx As Integer = 0 To Nodes(NodeIndex).ChildCount - 1
                    Dim Cn As Integer = Nodes(NodeIndex).Children(Idx)
                    If Nodes(Cn).ChildCount > 0 Then Return False
                Next
                Return True
            End If
        End Function

        ''' <summary>
        ''' FindTop gives the node at the current vertical scroll offset, and the first qualifying
        ''' node from there is taken. If its row is cut off by the data area, the next qualifying
        ''' node is used instead, as long as there is one.
        ''' </summary>
        Private Function GetFirstVisibleNodeIndex() As Integer
            Dim FirstIdx As Integer
            FirstIdx = GetNextNodeIndex(m_RowNodes.FindTop(m_ScrollV.Value, 0, -1), True)
            If Not IsRowVisible(m_RowNodes(FirstIdx).DataLink) Then
                Dim Idx As Integer = GetNextNodeIndex(m_RowNodes(FirstIdx).NextHierarchal(True), True)
                If Idx <> -1 Then FirstIdx = Idx
            End If
            Return FirstIdx
        End Function

        ''' <summary>
        ''' Moves forward through qualifying nodes from the top and returns the last one whose row
        ''' is fully shown. The equality test lets the first node pass even when it is cut off, so a
        ''' node is returned whenever one exists. A negative start index is returned as is.
        ''' </summary>
        Private Function GetLastVisibleNodeIndex() As Integer
            Dim LastIdx As Integer = GetNextNodeIndex(m_RowNodes.FindTop(m_ScrollV.Value, 0, -1), True)
            Dim LastGoodIdx As Integer = LastIdx
            Do Until LastIdx < 0 OrElse Not (IsRowVisible(m_RowNodes(LastIdx).DataLink) OrElse (LastGoodIdx = LastIdx))
                LastGoodIdx = LastIdx
                LastIdx = GetNextNodeIndex(m_RowNodes(LastIdx).NextHierarchal(True), True)
            Loop
            Return LastGoodIdx
        End Function

        ''' <summary>
        ''' Points m_CellRow at the visible row header for the table's current row; m_CellRow stays
        ''' unchanged when that row is off screen.
        ''' </summary>
        Private Sub UpdateCellRow()
            For Idx As Integer = 0 To m_VisibleRowsHeaders.Count - 1
                If m_VisibleRowsHeaders(Idx).m_Node.DataLink = m_Table.CurrentRowIndex Then
                    m_CellRow = m_VisibleRowsHeaders(Idx)
                    Exit For
                End If
            Next
        End Sub

        ''' <summary>
        ''' Gives the 1-based position of a table row among nodes that have data rows, in full tree
        ''' order whatever is expanded. Group nodes are not counted. For example, in the order
        ''' group, row 5, row 2, GetRowNo(2) is 2. It returns 0 for an index out of range, an empty
        ''' tree, or a row not found.
        ''' </summary>
        Private Function GetRowNo(ByVal RowIndex As Integer) As Integer
            If (RowIndex < 0) OrElse (RowIndex >= m_Table.RowCount) Then
                Return 0
            ElseIf m_RowNodes(0).ChildCount <= 0 Then
                Return 0
            Else
                Dim Result As Integer = 1
                Dim NodeIndex As Integer = m_RowNodes(0).Children(0)
                Do Until (NodeIndex <= 0) OrElse (m_RowNodes(NodeIndex).DataLink = RowIndex)
                    If m_RowNodes(NodeIndex).DataLink >= 0 Then Result += 1
                    NodeIndex = m_RowNodes(NodeIndex).NextHierarchal(False)
                Loop
                If NodeIndex <= 0 Then
                    Result = 0
                End If
                Return Result
            End If
        End Function

        ''' <summary>
        ''' Same count as GetRowNo, and it also stores the found node in m_CurrentNodeIndex, or -1
        ''' on every path that returns 0.
        ''' </summary>
        Private Function GetRowNoAndSetCurrentNodeIndex(ByVal RowIndex As Integer) As Integer
            If (RowIndex < 0) OrElse (RowIndex >= m_Table.RowCount) Then
                m_CurrentNodeIndex = -1
                Return 0
            ElseIf m_RowNodes(0).ChildCount <= 0 Then
                m_CurrentNodeIndex = -1
                Return 0
            Else
                Dim Result As Integer = 1
                Dim NodeIndex As Integer = m_RowNodes(0).Children(0)
                Do Until (NodeIndex <= 0) OrElse (m_RowNodes(NodeIndex).DataLink = RowIndex)
                    If m_RowNodes(NodeIndex).DataLink >= 0 Then Result += 1
                    NodeIndex = m_RowNodes(NodeIndex).NextHierarchal(False)
                Loop
                If NodeIndex <= 0 Then
                    m_CurrentNodeIndex = -1
                    Result = 0
                Else
                    m_CurrentNodeIndex = NodeIndex
                End If
                Return Result
            End If
        End Function

        ''' <summary>
        ''' Starts at the visible header HeaderIndex and moves forward past headers with no data
        ''' row, then converts the first row found into a row number. If none is found, GetRowNo
        ''' gets -1 and returns 0.
        ''' </summary>
        Private Function GetNextEditableRowNo(ByVal Headers As TGHeaders, ByVal HeaderIndex As Integer) As Integer
            If (Headers Is Nothing) OrElse (Headers.Count <= 0) Then
                Return 0
            ElseIf (HeaderIndex < 0) OrElse (HeaderIndex > Headers.Count) Then
                Return 0
            ElseIf m_RowNodes(0).ChildCount = 0 Then
                Return 0
            Else
                Dim RowIndex As Integer = Headers(HeaderIndex).m_Node.DataLink
                Dim Idx As Integer = HeaderIndex + 1
                Do While (RowIndex = -1) AndAlso (Idx < Headers.Count)
                    RowIndex = Headers(Idx).m_Node.DataLink
                    Idx += 1
                Loop
                Return GetRowNo(RowIndex)
            End If
        End Function
        ''' <summary>
        ''' Mirrors GetNextEditableRowNo going backward from HeaderIndex.
        ''' </summary>
        Private Function GetPreviousEditableRowNo(ByVal Headers As TGHeaders, ByVal HeaderIndex As Integer) As Integer
            If (Headers Is Nothing) OrElse Headers.Count <= 0 Then
                Return 0
            ElseIf (HeaderIndex < 0) OrElse HeaderIndex > Headers.Count Then
                Return 0
            ElseIf m_RowNodes(0).ChildCount = 0 Then
                Return 0
            Else
                Dim RowIndex = Headers(HeaderIndex).m_Node.DataLink
                Dim Idx As Integer = HeaderIndex - 1
                Do While (RowIndex = -1) AndAlso Idx >= 0
                    RowIndex = Headers(Idx).m_Node.DataLink
                    Idx -= 1
                Loop
                Return GetRowNo(RowIndex)
            End If
        End Function

        ''' <summary>
        ''' Indexes outside the table count as visible. Otherwise a row is visible only if one of
        ''' its visible row headers lies fully inside m_DataRect. The bottom edge is raised by the
        ''' horizontal scrollbar height when the bar is shown. If no header matches, the function
        ''' returns the default False.
        ''' </summary>
        Private Function IsRowVisible(ByVal RowIndex As Integer) As Boolean
            If (RowIndex < 0) OrElse (RowIndex >= m_Table.RowCount) Then
                Return True
            Else
                ' CInt(True) is -1 in Visual Basic, so Math.Abs turns the scrollbar's visibility
                ' into 1 or 0 before it is multiplied by the height.
                Dim ScrollHhh As Integer = Math.Abs(CInt(m_ScrollH.Visible)) * m_ScrollH.Size.Height
                Dim IsTop As Integer = 0
                For Idx As Integer = 0 To m_VisibleRowsHeaders.Count - 1
                    ' IsTop becomes 1 on the first pass and stays 1, so every header gets one
                    ' pixel of slack at the top. The last header also gets one pixel more room at
                    ' the bottom. For example, with a 17-pixel scrollbar, the limit is Bottom-17,
                    ' or Bottom-16 for the last header.
                    If Idx = 0 Then IsTop += 1
                    If (Idx = (m_VisibleRowsHeaders.Count - 1)) Then ScrollHhh -= 1
                    Dim Header As TGHeaders.TGHeader = m_VisibleRowsHeaders(Idx)
                    If (Header.m_Node.DataLink = RowIndex) AndAlso (Header.m_Rect.Bottom <= (m_DataRect.Bottom - ScrollHhh)) AndAlso ((Header.m_Rect.Top >= (m_DataRect.Top - IsTop))) Then
                        Return True
                    End If
                Next
            End If
        End Function

#End Region

#End Region
#End Region
#End Region

    End Class
End Namespace
