' Sizes the grid's rows and header levels from formatting rules, groups table rows into node trees
' with per-group measure totals, and applies pending row change notifications. Group calls
' GroupTableRow for each table row to build node paths and keys. It collects counts and measures
' in slot-indexed arrays and passes them to CalcNORMALDataMeasures (one tree) or CalcOLAPData (row
' and column trees), then calls SortNodes. The m_Collect*IDs lists, of which InvalidateRow fills
' the updated one, are drained by HasInvalidRows and ValidateDataSE. Updated and created rows are
' re-read through asynchronous queries, deletions move the selection, and lock flags are written
' into m_Table. OnInvalidateData sets m_invalidData, which makes the next ValidateDataSE discard
' all lists and reload.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Data.Common

Imports OblaTec.BW2Global
Imports OblaTec.BW2Global.Sql
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.SharedGridImp
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Controls.Dialog
Imports OblaTec.BW2Browser.Controls.Grid
Imports OblaTec.BW2Browser.Controls.Grid.Formatting
Imports OblaTec.BW2Browser.Dialogs.WindowChooser
Imports OblaTec.BW2Browser.Image
Imports OblaTec.BW2Browser.Rule
Imports OblaTec.Common

Imports RT = OblaTec.BW2Global.ComponentRuntime
Imports System.Globalization

Namespace Controls

    Partial Public Class TreeGrid
        Inherits Forms.Control
        Implements IScrollable, IFilterable, Infos.IUpdatableGridInfo

#Region "Dimension and coordinates of rows and columns"

        ''' <summary>
        ''' Fills m_ColIndentions with cumulative header offsets per column level and stores each
        ''' row's height in m_RowNodes. With at most one formatting entry every level gets
        ''' m_RowHeight; otherwise heights come from measured format rules plus 3 pixels of padding.
        ''' </summary>
        Private Sub SetDimensions()
            Dim Cnt As Integer
            Dim RowHeight As Integer
            Dim gClip As System.Drawing.Graphics

            If m_Formatting Is Nothing Then m_Formatting = New GridFormats(Me)
            m_Formatting.ClearHeights()
            ' Entry k+1 holds the offset below column header level k, so for MaxLevel 1 the array
            ' has three entries, 0 to 2.
            ReDim m_ColIndentions(m_ColNodes.MaxLevel + 1)   'We use 1-based index m_ColNodes.MaxLevel is zero based
            m_ColIndentions(0) = 0
            If m_Formatting.Count <= 1 Then
                'No rules are defined: Assign the same height to all rows and indent
                RowHeight = Me.m_RowHeight
                ' Each entry adds one row height to the previous one, so with m_RowHeight 20 and
                ' MaxLevel 1 the offsets are 0, 20, 40.
                For Cnt = 1 To m_ColIndentions.GetUpperBound(0)
                    m_ColIndentions(Cnt) = m_ColIndentions(Cnt - 1) + RowHeight
                Next Cnt
            Else
                gClip = Nothing
                Try
                    ' The container's Graphics is needed to measure text in GetHeight; the Finally
                    ' block disposes it even when measuring throws.
                    gClip = Container.CreateGraphics
                    ' Padding added on top of every measured height.
                    Dim extraTB As Integer = 3
                    'Calculate Rowheight
                    If m_RowNodes.Count > 1 Then
                        Dim NodeIDX As Integer = 0
                        ' OLAP walks from node 0 itself; other styles skip the root and start at
                        ' its first child.
                        If (m_Style <> StyleTypes.OLAP) Then NodeIDX = m_RowNodes.Item(0).Children(0)
                        Dim FirstRow As Boolean = True
                        ' NextHierarchal(False) returns a negative index after the last node,
                        ' which ends the walk.
                        While (NodeIDX >= 0)
                            ' In normal style a row node with an empty key is a total row; in
                            ' Outlook style level-1 nodes count as total rows.
                            Dim IsNormalStyleTotalsRow As Boolean = (m_RowNodes.Item(NodeIDX).Key = "")
                            Dim IsOutlookStyleTotalsRow As Boolean = (Me.IsOutlookStyle AndAlso m_RowNodes.Item(NodeIDX).Level = 1)
                            ' 5 is the floor height; a row that reaches no measuring branch below
                            ' is stored with this value.
                            RowHeight = 5
                            Select Case (m_Style)
                                Case StyleTypes.OLAP
                                    RowHeight = Math.Max(RowHeight, extraTB + CInt(m_Formatting.GetHeight(gClip, "row", m_RowNodes.Item(NodeIDX), Nothing)))
                                Case Else
                                    If (m_Style = StyleTypes.Normal AndAlso (IsNormalStyleTotalsRow OrElse IsOutlookStyleTotalsRow)) Then
                                        'the total and subtotal column nodes have no own labels - so they are skipped from rules
                                        RowHeight = Math.Max(RowHeight, extraTB + CInt(m_Formatting.GetHeight(gClip, "row", m_RowNodes.Item(NodeIDX), Nothing)))
                                    ElseIf (FirstRow) Then
                                        Dim CNodeIDX As Integer = 0
                                        ' RowHeight is the rule with minimum height (keeps always space for standard columns)
                                        If (m_Style <> StyleTypes.OLAP) Then CNodeIDX = m_ColNodes.Item(0).Children(0)
                                        ' The row gets the largest rule height over all column
                                        ' nodes plus padding, so every cell of the row fits.
                                        Do While (CNodeIDX >= 0)
                                            RowHeight = Math.Max(RowHeight, extraTB + CInt(m_Formatting.GetHeight(gClip, m_ColNodes.Item(CNodeIDX), m_RowNodes.Item(NodeIDX), Nothing)))
                                            CNodeIDX = m_ColNodes.Item(CNodeIDX).NextHierarchal(False)
                                        Loop
                                    End If
                            End Select
                            m_RowNodes.SetSize(NodeIDX, RowHeight)
                            NodeIDX = m_RowNodes.Item(NodeIDX).NextHierarchal(False)
                        End While
                    End If

                    'Calculate ColHeight
                    If (m_Style = StyleTypes.OLAP) AndAlso (m_ColNodes.Count > 0) Then
                        Dim Idx As Integer = 0
                        If (m_Style <> StyleTypes.OLAP) Then Idx = m_ColNodes.Item(0).Children(0)
                        Do While (Idx >= 0)
                            ' Per level keep the tallest column node; at this point the array
                            ' holds each level's height, not yet an offset.
                            m_ColIndentions(m_ColNodes.Item(Idx).Level + 1) = Math.Max(m_ColIndentions(m_ColNodes.Item(Idx).Level + 1), extraTB + CInt(m_Formatting.GetHeight(gClip, "col", m_ColNodes.Item(Idx), Nothing)))
                            Idx = m_ColNodes.Item(Idx).NextHierarchal(False)
                        Loop
                        ' A prefix sum turns level heights into offsets: heights 20 and 18 at
                        ' levels 0 and 1 give 0, 20, 38.
                        For Cnt = 1 To m_ColIndentions.GetUpperBound(0)
                            m_ColIndentions(Cnt) += m_ColIndentions(Cnt - 1)
                        Next
                        ' Column sizes are set only after the offsets are final.
                        SetSizeColumnsOLAP()
                    End If
                Finally
                    If gClip IsNot Nothing Then
                        gClip.Dispose()
                        gClip = Nothing
                    End If
                End Try
            End If
        End Sub

#End Region

#Region " Grouping and Sorting "
        ''' <summary>
        ''' Builds the node trees in Nodes from m_Table, one tree per header group in GC, paired by
        ''' index. It accumulates per-group counts and measure values, hands them to
        ''' CalcNORMALDataMeasures or CalcOLAPData, and sorts the nodes at the end.
        ''' </summary>
        Private Sub Group(ByVal Nodes() As TGNodes, ByVal GC() As TGHeaders)
            'GC - Headers to group
            'Measures - Columns to Summarize
            Dim Cnt, RowCount, b As Integer
            Dim MeasureIDX As Integer
            Dim IsOLAPStyle As Boolean = (m_Style = StyleTypes.OLAP)
            Dim Measures As TGHeaders
            Dim h As TGHeaders.TGHeader
            Dim MeasureFields() As Integer
            Dim GroupFields(), OriginGroupFields(), GroupFormats() As Object

            ' OLAP and the other styles keep separate measure header lists.
            If (IsOLAPStyle) Then
                Measures = m_MeasuresHeaders
            Else
                Measures = m_MeasuresHeadersNormal
            End If

            MeasureIDX = 0
            ReDim MeasureFields(Measures.Count - 1)
            For Cnt = 0 To Measures.Count - 1
                h = Measures(Cnt)
                'Calculate the min max distinct on all node levels, not only on row and column space totals
                Dim cMaxMinMeasure As Boolean = Me.IsMaxMinMeasure(h)
                Dim cOtherMeasurOrUseAverage As Boolean = Not Me.IsCountMeasure(h)
                Dim cUseAverage As Boolean = (h.m_CalculateSum OrElse h.m_CalculateAverage)

                ' A header becomes a measure when it is numeric or a date outside OLAP, for
                ' min/max, or when it is not a count-type field and either OLAP is active or it
                ' asks for sum or average. Chosen headers get their position in MeasureFields as
                ' m_MeasureIndex; all others get -1.
                If (cMaxMinMeasure AndAlso (Not IsOLAPStyle)) OrElse _
                 (cOtherMeasurOrUseAverage AndAlso (IsOLAPStyle OrElse cUseAverage)) Then
                    MeasureFields(MeasureIDX) = h.m_FieldIndex
                    h.m_MeasureIndex = MeasureIDX
                    MeasureIDX += 1
                Else
                    h.m_MeasureIndex = -1
                End If
            Next
            ' MeasureFields is trimmed to the chosen headers and MeasureIDX becomes the last valid
            ' index, so it is -1 and every measure loop below is skipped when no header qualifies.
            ReDim Preserve MeasureFields(MeasureIDX - 1)
            MeasureIDX -= 1

            'Create group fields
            ReDim OriginGroupFields(GC.GetUpperBound(0)) 'Holds the indexes of Grouping fields in the original table
            ReDim GroupFields(GC.GetUpperBound(0))      'Holds the indexes of Grouping fields in the temporary table
            ReDim GroupFormats(GC.GetUpperBound(0))   'Holds the formats of Grouping fields in the original table
            For Cnt = 0 To GC.GetUpperBound(0)
                Dim GrpCount As Integer
                GrpCount = GC(Cnt).Count
                Dim GrpOriginFields(GrpCount - 1) As Integer
                Dim GrpFields(GrpCount - 1) As Integer
                Dim GrpFormats(GrpCount - 1) As String
                For b = 0 To GrpCount - 1
                    Dim hea As TGHeaders.TGHeader
                    hea = GC(Cnt)(b)
                    ' The original column index is used only for untranslated or prefix-translated
                    ' headers with a non-normal sort type whose field exists in m_Table. Otherwise
                    ' -1 makes GroupTableRow group by the formatted value alone.
                    If hea.m_TranslationPrefix <> "" OrElse hea.Translation = "" Then
                        'Find the index of the field
                        If (hea.m_SortAsDatatype <> SortAsDataTypes.asNormal) Then
                            If (m_Table.Columns.Column(hea.FieldName) Is Nothing) Then
                                GrpOriginFields(b) = -1
                            Else
                                GrpOriginFields(b) = m_Table.Columns.Column(hea.FieldName).Index
                            End If
                        Else
                            GrpOriginFields(b) = -1
                        End If
                    Else
                        'Group by the translation not by the value
                        GrpOriginFields(b) = -1
                    End If
                    ' m_FieldIndex supplies the displayed value, and ValueFormat gives the text
                    ' format used to build keys.
                    GrpFields(b) = hea.m_FieldIndex
                    GrpFormats(b) = hea.ValueFormat(False)
                Next
                OriginGroupFields(Cnt) = GrpOriginFields
                GroupFields(Cnt) = GrpFields
                GroupFormats(Cnt) = GrpFormats
                ' Each tree is emptied and told the table row count before nodes are added.
                Nodes(Cnt).Clear()
                Nodes(Cnt).SetExpectedCount(m_Table.RowCount)
            Next

            'Create auxiliary arrays to hold info about the grouped nodes
            Dim GroupIndex As New Hashtable 'Index array
            Dim GroupDistinctCount() As Integer   'Holds the number of rows that fall in a specific group
            Dim GroupIDX(,) As Integer 'Holds the index of the node containing a distinct element
            Dim GroupMeasures(,) As Double    'Average or total of the measures
            Dim OLAPCountIDX As Integer

            ' Sized by row count because there cannot be more distinct groups than rows; only
            ' slots 0 to GroupIndex.Count-1 are filled.
            ReDim GroupDistinctCount(m_Table.RowCount - 1)
            ' Column 0 holds the row-tree node index and column 1 the column-tree node index.
            ReDim GroupIDX(m_Table.RowCount - 1, 1)
            ReDim GroupMeasures(m_Table.RowCount - 1, MeasureIDX)
            OLAPCountIDX = -1
            ' When the table has an OLAPTotalCount column, each row is treated as pre-aggregated
            ' and adds that count to its group instead of 1.
            If (m_Table.Columns("OLAPTotalCount")) Then OLAPCountIDX = m_Table.Columns.Column("OLAPTotalCount").Index

            ' With a single tree there is no row/column nesting. Each table row also gets a leaf
            ' node (AddLast True), and the minimum, maximum and sum are tracked.
            If (Nodes.GetUpperBound(0) = 0) Then
                'Special group for no rows or columns ; No nested grouping at all
                Dim GroupTotals(m_Table.RowCount - 1, MeasureIDX) As Object
                Dim GroupTotalsMax(m_Table.RowCount - 1, MeasureIDX) As Object
                For RowCount = 0 To m_Table.RowCount - 1
                    ' The node index is written into the next free slot; if the group already
                    ' exists, that slot is overwritten by a later row.
                    Dim FinalIDX As Integer = GroupIndex.Count
                    Dim value As Long
                    'Group the values at the latest level and get index to values
                    GroupIDX(FinalIDX, 0) = Nodes(0).GetIndexFromKey(GroupTableRow(RowCount, Nodes(0), _
                        GroupFields(0), OriginGroupFields(0), GroupFormats(0), True))
                    value = GroupIDX(FinalIDX, 0)
                    ' GroupIndex maps a group node index to its compact slot; node indexes 7, 9, 7
                    ' in that order yield slots 0, 1, 0.
                    If (GroupIndex.ContainsKey(value) = False) Then
                        FinalIDX = GroupIndex.Count
                        GroupIndex.Add(value, FinalIDX)
                    Else
                        FinalIDX = GroupIndex(value)
                    End If
                    'Update Sums andDistinct Counts
                    If (OLAPCountIDX > -1) Then
                        GroupDistinctCount(FinalIDX) += CInt(m_Table.GetValue(RowCount, OLAPCountIDX))
                    Else
                        GroupDistinctCount(FinalIDX) += 1   'Update the distinct count
                    End If
                    For idx As Integer = 0 To MeasureIDX
                        Select Case m_Table.Columns.Column(MeasureFields(idx)).DataType
                            Case DataTypeEnum.tDate
                                Dim CellValue As Date
                                Dim GroupCelldate As Date
                                CellValue = CDate(m_Table.GetValue(RowCount, MeasureFields(idx)))
                                ' An empty slot converts to the earliest Date, so the first date
                                ' always replaces it; GroupTotals ends up with the latest date of
                                ' the group.
                                GroupCelldate = GroupTotals(FinalIDX, idx)
                                If (GroupCelldate.CompareTo(CellValue) < 0) Then
                                    GroupTotals(FinalIDX, idx) = CellValue
                                End If
                                ' GroupTotalsMax keeps the earliest date, seeded by the first
                                ' value seen.
                                If (GroupTotalsMax(FinalIDX, idx) Is Nothing) Then
                                    GroupTotalsMax(FinalIDX, idx) = CellValue
                                Else
                                    GroupCelldate = GroupTotalsMax(FinalIDX, idx)
                                    If (GroupCelldate.CompareTo(CellValue) > 0) Then
                                        GroupTotalsMax(FinalIDX, idx) = CellValue
                                    End If
                                End If
                                'for date there is no average- set the values to 0
                                GroupMeasures(FinalIDX, idx) += 0.0
                            ' For numbers GroupTotals keeps the largest value, GroupTotalsMax the
                            ' smallest and GroupMeasures the sum. For example 4, 9, 2 give 9, 2
                            ' and 15; other data types add nothing.
                            Case DataTypeEnum.tLong, DataTypeEnum.tDecimal, DataTypeEnum.tDecimal, _
                                DataTypeEnum.tInteger, DataTypeEnum.tDecimal
                                Dim CellValue As Double
                                CellValue = CDbl(m_Table.GetValue(RowCount, MeasureFields(idx)))
                                GroupTotals(FinalIDX, idx) = If(GroupTotals(FinalIDX, idx) Is Nothing, CellValue, Math.Max(CDbl(GroupTotals(FinalIDX, idx)), CellValue))
                                If (GroupTotalsMax(FinalIDX, idx) Is Nothing) Then
                                    GroupTotalsMax(FinalIDX, idx) = CellValue
                                Else
                                    GroupTotalsMax(FinalIDX, idx) = Math.Min(CDbl(GroupTotalsMax(FinalIDX, idx)), CellValue)
                                End If
                                GroupMeasures(FinalIDX, idx) += CellValue
                        End Select
                    Next
                Next
                ' Passes the last used slot index, not the count.
                CalcNORMALDataMeasures(GroupIndex.Count - 1, GroupIDX, GroupDistinctCount, GroupMeasures, GroupTotals, GroupTotalsMax)
            Else
                'OLAP nodes
                Try
                    ' Distinct row and column node indexes seen, used to derive the total counts.
                    Dim hasRowTotals As New Hashtable
                    Dim hasColumnTotals As New Hashtable
                    Dim cTotalsRowsCount, cTotalsColumnsCount As Integer
                    For RowCount = 0 To m_Table.RowCount - 1
                        Dim cFinalIDX As Integer
                        Dim cValueRow, cValueColumn As Long
                        Dim cNodeIDX As Integer
                        Dim cUniID As Long

                        cFinalIDX = GroupIndex.Count

                        'Group the values at the latest level and get index to values
                        For cNodeIDX = 0 To Nodes.GetUpperBound(0)
                            ' One node index per tree; since GroupIDX has two columns, tree 0 is
                            ' the row tree and tree 1 the column tree.
                            GroupIDX(cFinalIDX, cNodeIDX) = Nodes(cNodeIDX).GetIndexFromKey(GroupTableRow(RowCount, Nodes(cNodeIDX), _
                            GroupFields(cNodeIDX), OriginGroupFields(cNodeIDX), GroupFormats(cNodeIDX), False))
                        Next
                        cValueRow = GroupIDX(cFinalIDX, 0)
                        cValueColumn = GroupIDX(cFinalIDX, 1)
                        If (hasRowTotals.ContainsKey(cValueRow) = False) Then
                            hasRowTotals.Add(cValueRow, cValueRow)
                        End If
                        If (hasColumnTotals.ContainsKey(cValueColumn) = False) Then
                            hasColumnTotals.Add(cValueColumn, cValueColumn)
                        End If
                        ' Packs both node indexes into one key. Row 5 and column 3 give 3 *
                        ' 4294967296 + 5 = 12884901893, so each row/column cell gets its own slot.
                        ' The product is computed as a Double and is exact only below 2^53.
                        cUniID = CLng(cValueRow + cValueColumn * 4294967296.0)
                        cFinalIDX = 0
                        If (GroupIndex.ContainsKey(cUniID) = False) Then
                            cFinalIDX = GroupIndex.Count
                            GroupIndex.Add(cUniID, cFinalIDX)
                        Else
                            cFinalIDX = GroupIndex(cUniID)
                        End If

                        'Update Sums and DistinctCount
                        If (OLAPCountIDX > -1) Then
                            GroupDistinctCount(cFinalIDX) += CInt(m_Table.GetValue(RowCount, OLAPCountIDX))
                        Else
                            GroupDistinctCount(cFinalIDX) += 1   'Update the distinct count
                        End If
                        ' OLAP measures are plain sums; minimum and maximum are not tracked here.
                        For idx As Integer = 0 To MeasureIDX
                            GroupMeasures(cFinalIDX, idx) += CDbl(m_Table.GetValue(RowCount, MeasureFields(idx)))
                        Next
                    Next

                    ' count unique field
                    cTotalsRowsCount = hasRowTotals.Count * (GC(0).Count + 1)
                    cTotalsColumnsCount = hasColumnTotals.Count * (GC(1).Count + 1)

                    CalcOLAPData(cTotalsRowsCount, cTotalsColumnsCount, GroupIDX, GroupDistinctCount, GroupMeasures, GroupIndex.Count - 1)
                Catch ex As Exception
                    ' A failure is traced, and grouping still goes on to SortNodes with whatever
                    ' nodes were built.
                    TraceError(ex)
                End Try
            End If

            SortNodes(Nodes, GC)
        End Sub

        ''' <summary>
        ''' Adds the group path of table row Index to Nodes, one node per grouping field, and
        ''' returns the key of the deepest group node.
        ''' </summary>
        Private Function GroupTableRow(ByVal Index As Integer, ByVal Nodes As TGNodes, _
                ByVal GroupFields() As Integer, ByVal OriginGroupFields() As Integer, _
                ByVal ValueFormats() As String, ByVal AddLast As Boolean) As String
            Dim sKey, sParentKey As String
            Dim q As Integer
            Dim GroupValue, GroupContent As String

            sKey = ""
            sParentKey = ""
            For q = 0 To GroupFields.GetUpperBound(0)
                Dim fieldIdx As Integer
                Dim value As Object
                value = m_Table.GetValue(Index, GroupFields(q))
                ' Display text of the grouping value; it becomes the node text and, lowercased,
                ' the key segment.
                GroupValue = GetFormattedText(value, ValueFormats(q), -1, False)
                GroupContent = ""
                'Group by the value field and not by the text field used for sorting
                fieldIdx = OriginGroupFields(q)
                ' GroupContent stores the original column value, with booleans as "1"/"0", so
                ' nodes carry the raw value next to their text.
                If (fieldIdx <> -1) Then
                    If (m_Table.Columns.Column(fieldIdx).DataType = DataTypeEnum.tBoolean) Then
                        If CBool(m_Table.GetValue(Index, fieldIdx)) Then
                            GroupContent = "1"
                        Else
                            GroupContent = "0"
                        End If
                    Else
                        GroupContent = CType(m_Table.GetValue(Index, fieldIdx), String)
                    End If
                ElseIf (m_Style = StyleTypes.OLAP) AndAlso (IsNumeric(value)) Then
                    'Special case only in OLAP mode if we group a group oon multiple header dimensions
                    'then the difference between the values have to be automatically a locical value
                    'like for month,week,quater .... not only text representation 
                    Dim cValueFormat As String = ValueFormats(q).ToLower(CultureInfo.InvariantCulture)
                    ' In OLAP a numeric value with a month, week, weekday or quarter format keeps
                    ' its number as content, so those groups carry their numeric value rather than
                    ' only their text.
                    If InStr(cValueFormat, "month") > 0 OrElse InStr(cValueFormat, "week") > 0 OrElse _
                        InStr(cValueFormat, "weekday") > 0 OrElse InStr(cValueFormat, "quarter") > 0 Then
                        GroupContent = CStr(CDec(value))
                    End If
                End If


                If (GroupValue IsNot Nothing) Then
                    ' Keys grow as comma-separated lowercase segments, so grouping ignores case:
                    ' values North and Oslo give ",north" and then ",north,oslo". A Nothing text
                    ' adds an empty segment.
                    sKey &= "," & GroupValue.ToLower(CultureInfo.InvariantCulture)
                Else
                    sKey &= ","
                End If
                ' Only the first row of a group creates its node; later rows find the key already
                ' present.
                If (Not Nodes.KeyExists(sKey)) Then
                    Nodes.Add(sParentKey, sKey, -1, GroupValue, GroupContent)
                End If
                ' The next field's node hangs under this one.
                sParentKey = sKey
            Next
            ' In single-tree mode each table row also becomes a leaf with an empty key under its
            ' deepest group, carrying the row index.
            If (AddLast) Then Nodes.Add(sKey, "", Index, "", "")
            Return sKey
        End Function

#End Region

#Region "Methods added on insert/delete/new row/column/datavalue"

        ''' <summary>
        ''' True for numeric and date headers, which Group treats as min/max measures outside OLAP.
        ''' </summary>
        Private Function IsMaxMinMeasure(ByVal h As TGHeaders.TGHeader) As Boolean
            Dim isMaxMin As Boolean
            Select Case h.m_DataType
                Case DataTypeEnum.tLong, DataTypeEnum.tDecimal, DataTypeEnum.tDecimal, _
                 DataTypeEnum.tInteger, DataTypeEnum.tDecimal
                    isMaxMin = True
                Case DataTypeEnum.tDate
                    isMaxMin = True
            End Select
            Return isMaxMin
        End Function
        ''' <summary>
        ''' True for string, boolean, date, byte-array and unique-ID headers. Other types count only
        ''' when the field name ends in _id or _boid, in any case. Group leaves such headers out of
        ''' OLAP sums. A date header is both a min/max and a count measure.
        ''' </summary>
        Private Function IsCountMeasure(ByVal h As TGHeaders.TGHeader) As Boolean
            Dim isCount As Boolean
            Select Case h.m_DataType
                Case DataTypeEnum.tString, DataTypeEnum.tBoolean, DataTypeEnum.tDate, _
                     DataTypeEnum.tByteArray
                    isCount = True
                Case DataTypeEnum.tUniqueID, DataTypeEnum.tByteArray
                    isCount = True
                Case Else
                    If h.FieldName.EndsWith("_id", StringComparison.InvariantCultureIgnoreCase) _
                        OrElse h.FieldName.EndsWith("_boid", StringComparison.InvariantCultureIgnoreCase) Then
                        isCount = True
                    End If
            End Select
            Return isCount
        End Function
        ''' <summary>
        ''' Returns -1 when there is no table, no ID column name, or the column test on m_Table
        ''' fails.
        ''' </summary>
        Public Function GetRowIndex(ByVal ItemID As Long) As Integer
            Dim row As Integer
            If (m_Table Is Nothing OrElse m_IDColumn Is Nothing) Then
                row = -1
            ElseIf m_Table.Columns(m_IDColumn) Then
                row = m_Table.GetRowIndex(ItemID, m_IDColumn)
            Else
                row = -1
            End If
            Return row
        End Function
        ''' <summary>
        ''' Same lookup as the ID overload, for any key and column name.
        ''' </summary>
        Public Function GetRowIndex(ByVal key As Object, ByVal column As String) As Integer
            Dim row As Integer
            If (m_Table Is Nothing OrElse column Is Nothing) Then
                row = -1
            ElseIf m_Table.Columns(column) Then
                row = m_Table.GetRowIndex(key, column)
            Else
                row = -1
            End If
            Return row
        End Function

        Public Sub InvalidateRow(ByVal ItemID As Long)
            ' Only records the ID; the row is re-read later when HasInvalidRows or ValidateDataSE
            ' runs UpdateTableUpdatedIDs. Nothing is recorded without an ID column.
            If m_IDColumn <> "" AndAlso m_Table.Columns(m_IDColumn) Then
                m_CollectUpdatedIDs = SetCollectIDExplicit(m_CollectUpdatedIDs, ItemID)
            End If
        End Sub

        ''' <summary>
        ''' Returns True when every ItemID in CollectedInfo also appears in m_CollectSavedIDs. A
        ''' missing or empty saved list, or a missing collected list, gives False. Each pair is
        ''' compared, so the cost is the product of both list sizes.
        ''' </summary>
        Private Function AreItemsAlreadyHandled(ByVal CollectedInfo As System.Collections.ArrayList) As Boolean
            Dim HandledItems As Boolean

            If m_CollectSavedIDs Is Nothing OrElse m_CollectSavedIDs.Count <= 0 Then
                'Nothing to handle
                HandledItems = False
            ElseIf CollectedInfo Is Nothing OrElse CollectedInfo.Capacity <= 0 Then
                'Nothing to handle
                HandledItems = False
            Else
                HandledItems = True
                For Each ci As CollectInfo In CollectedInfo
                    Dim ItemHandles As Boolean = False

                    For Each si As CollectInfo In m_CollectSavedIDs
                        If ((ci.ItemID = si.ItemID)) Then
                            ItemHandles = True
                        End If
                    Next
                    If Not ItemHandles Then
                        HandledItems = False
                        Exit For
                    End If
                Next
            End If

            Return HandledItems
        End Function
        Private Function UpdateTableUpdatedIDs() As Boolean
            Dim needRefresh As Boolean
            Dim statement As String

            If (m_CollectUpdatedIDs Is Nothing OrElse m_CollectUpdatedIDs.Count <= 0) Then
                ' nothing
            ElseIf (AreItemsAlreadyHandled(m_CollectUpdatedIDs)) Then
                m_CollectSavedIDs = Nothing
                m_CollectUpdatedIDs = Nothing
            Else
                needRefresh = False
                ' Builds the IN list; IDs 12, 15 and 20 give "12, 15, 20".
                Dim values As String = ""
                For Each info As CollectInfo In m_CollectUpdatedIDs
                    If (values = "") Then
                        values &= info.ItemID.ToString()
                    Else
                        values &= ", " & info.ItemID.ToString()
                    End If
                Next
                statement = GetStatement(m_IDColumn & " IN (" & values & ")", False, Nothing, True, True)
                ' An empty statement from GetStatement means nothing is requested.
                If statement.Trim <> "" Then
                    'Important: Set m_collectUpdatedIDs to Nothing to avoid double  execution of the same notification
                    Dim ownertag As Object = m_CollectUpdatedIDs
                    m_CollectUpdatedIDs = Nothing
                    Dim noticeTableConsumer As New AsyncGetTableConsumer 'read for async cache an an interface implementation to GetTable in portal
                    ' The consumer is held in m_AsyncTableConsumers while its request is pending.
                    m_AsyncTableConsumers.Add(noticeTableConsumer)
                    AddHandler noticeTableConsumer.AsyncDataAvailable, AddressOf AsyncUpdateHandler
                    AddHandler noticeTableConsumer.AsyncDataRequestFailed, AddressOf AsyncUpdateFailedHandler
                    ' Every "LEFT MERGE JOIN" is rewritten, case-insensitively, before the
                    ' statement is sent.
                    statement = Replace(statement, "LEFT MERGE JOIN", "LEFT JOIN", 1, -1, CompareMethod.Text)
                    m_Portal.AsyncGetTableProvider.GetTableWithCacheUpdate(noticeTableConsumer, statement, ownertag)
                End If

                ' The list is cleared even when no statement was produced, so these IDs are not
                ' retried.
                m_CollectUpdatedIDs = Nothing
            End If
            ' needRefresh stays False in every branch; fetched rows arrive through
            ' AsyncUpdateHandler instead of a full refresh.
            UpdateTableUpdatedIDs = needRefresh
        End Function
        ''' <summary>
        ''' Same flow as UpdateTableUpdatedIDs for created IDs, using AsyncCreateHandler. It returns
        ''' DoRefresh unchanged, so the caller's refresh decision passes through.
        ''' </summary>
        Private Function UpdateTableCreatedIDs(DoRefresh As Boolean) As Boolean
            Dim statement As String

            If (m_CollectCreatedIDs Is Nothing OrElse m_CollectCreatedIDs.Count <= 0) Then
                ' nothing
            ElseIf (AreItemsAlreadyHandled(m_CollectCreatedIDs)) Then
                m_CollectSavedIDs = Nothing
                m_CollectCreatedIDs = Nothing
            Else
                Dim values As String = ""
                For Each info As CollectInfo In m_CollectCreatedIDs
                    If (values = "") Then
                        values &= info.ItemID.ToString()
                    Else
                        values &= ", " & info.ItemID.ToString()
                    End If
                Next
                statement = GetStatement(m_IDColumn & " IN (" & values & ")", False, Nothing, True, True)
                If statement.Trim <> "" Then
                    'Important: Set m_collectCreatedIDs to Nothing to avoid double  execution of the same notification
                    Dim ownertag As Object = m_CollectCreatedIDs
                    m_CollectCreatedIDs = Nothing
                    Dim noticeTableConsumer As New AsyncGetTableConsumer 'read for async cache an an interface implementation to GetTable in portal
                    m_AsyncTableConsumers.Add(noticeTableConsumer)
                    AddHandler noticeTableConsumer.AsyncDataAvailable, AddressOf AsyncCreateHandler
                    AddHandler noticeTableConsumer.AsyncDataRequestFailed, AddressOf AsyncCreateFailedHandler
                    statement = Replace(statement, "LEFT MERGE JOIN", "LEFT JOIN", 1, -1, CompareMethod.Text)
                    m_Portal.AsyncGetTableProvider.GetTableWithCacheUpdate(noticeTableConsumer, statement, ownertag)
                End If


                m_CollectCreatedIDs = Nothing
            End If
            UpdateTableCreatedIDs = DoRefresh
        End Function
        ''' <summary>
        ''' Copies each CollectInfo.IsLocked into the lock column of its matching row and returns
        ''' True when at least one row changed. Returns False when m_Table lacks the ID or lock
        ''' column.
        ''' </summary>
        Private Function UpdateTableLockedIDs(ByVal IDs As ArrayList) As Boolean
            Dim somethingLocked As Boolean
            Dim infoCI As CollectInfo
            Dim InfoRow As Integer
            Dim Cnt As Integer


            If (IDs Is Nothing OrElse IDs.Count <= 0) Then
                somethingLocked = False
            ElseIf m_Table Is Nothing OrElse Not m_Table.Columns(m_IDColumn) Then
                Return False
            ElseIf Not m_Table.Columns(m_ItemLockedColumnName) Then
                Return False
            Else
                somethingLocked = False
                For Cnt = 0 To IDs.Count - 1
                    infoCI = CType(IDs(Cnt), CollectInfo)
                    InfoRow = m_Table.GetRowIndex(infoCI.ItemID, m_IDColumn)
                    ' IDs that are not in the loaded table are skipped.
                    If InfoRow >= 0 AndAlso InfoRow < m_Table.RowCount Then
                        m_Table.SetValue(InfoRow, m_ItemLockedColumnName, infoCI.IsLocked)
                        somethingLocked = True
                    End If
                Next
                ' The caller's list is emptied; setting the ByVal parameter to Nothing leaves the
                ' caller still pointing at that now empty list.
                IDs.Clear()
                IDs = Nothing
            End If

            Return somethingLocked
        End Function
        ''' <summary>
        ''' Drains the updated, deleted and created lists in that order and returns True when a full
        ''' refresh is needed, which deletions cause; locked IDs are left for ValidateDataSE. Any
        ''' exception is traced and reported as False.
        ''' </summary>
        Public Function HasInvalidRows() As Boolean
            Try
                Dim RefreshData As Boolean = UpdateTableUpdatedIDs()
                If (Not m_CollectDeletedIDs Is Nothing AndAlso m_CollectDeletedIDs.Count > 0) Then
                    ' Deletions move the selection to the next ID before the list is dropped.
                    SelectNextID()
                    m_CollectDeletedIDs = Nothing
                    RefreshData = True
                End If
                RefreshData = UpdateTableCreatedIDs(RefreshData)
                Return RefreshData
            Catch ex As Exception
                TraceError(ex)
                Return False
            End Try
        End Function
        Protected Overrides Sub OnInvalidateData()
            ' Only sets the flag; the reload happens on the next ValidateDataSE.
            m_invalidData = True     ' Suspend updates until refreshed 
        End Sub
        ''' <summary>
        ''' Applies pending changes. After OnInvalidateData everything collected is discarded for a
        ''' full InvalidateData. Otherwise the same steps as HasInvalidRows run, plus lock updates,
        ''' and their results choose between a full reload and a local rearrange.
        ''' </summary>
        Public Sub ValidateDataSE()
            Try
                Dim RefreshData As Boolean = False
                Dim needsRearrange As Boolean = False
                If m_invalidData Then
                    RefreshData = True
                    ' Collected IDs are dropped because the full reload reads every row anyway.
                    m_CollectDeletedIDs = Nothing
                    m_CollectCreatedIDs = Nothing
                    m_CollectUpdatedIDs = Nothing
                    m_CollectSavedIDs = Nothing
                    m_CollectLockedIDs = Nothing
                    InvalidateData()
                    Exit Sub
                End If

                RefreshData = UpdateTableUpdatedIDs()
                If (Not m_CollectDeletedIDs Is Nothing AndAlso m_CollectDeletedIDs.Count > 0) Then
                    SelectNextID()
                    m_CollectDeletedIDs = Nothing
                    RefreshData = True
                End If
                RefreshData = UpdateTableCreatedIDs(RefreshData)
                needsRearrange = UpdateTableLockedIDs(m_CollectLockedIDs)

                ' A full reload takes precedence; a lock-only change needs no query.
                If (RefreshData) Then
                    RememberSelectedIDs()
                    RefreshDataInner(True, True)
                ElseIf (needsRearrange) Then
                    ' Lock changes only alter values already in m_Table, so rows are rearranged
                    ' and redrawn, menu enablement is re-queried and the standard toolbar is
                    ' refreshed.
                    ArrangeRows()
                    InvalidateDisplay()
                    RaiseQueryMenuItemEnabled()
                    m_TB_Standard.Refresh()
                End If
            Catch ex As Exception
                ' Errors are traced and not rethrown, so the caller continues.
                TraceError(ex)
            End Try
        End Sub
#End Region

    End Class

End Namespace
