' Paints the grid's data rows and its header areas. DrawDataNormal calls
' CalculateMeasuresPositionAndSize, then walks the visible row headers. A row whose node key is
' empty is drawn column by column through DrawDataCellNormal; any other row is drawn as a group
' header through DrawDataHeader. DrawColumns picks OLAP or normal column header painting from
' m_Style, and OLAP headers go through DrawHeaderOLAP with a "col" or "row" format key. Each step
' gets a FormatRenderer from m_Formatting, draws inside a clip Region, then resets the clip and
' disposes the renderer and regions. Callers combine BorderDrawPos flags (Begin, Middle, End) so
' the renderer knows where a cell sits in its run and can join borders.
Imports OblaTec.BW2Browser.Controls.Grid
Imports OblaTec.BW2Browser.Controls.Grid.CaptionUtil
Imports OblaTec.BW2Browser.Controls.Grid.Excel
Imports OblaTec.BW2Browser.Controls.Grid.ExportToJson
Imports OblaTec.BW2Browser.Controls.Grid.Formatting
Imports OblaTec.BW2Browser.Controls.Grid.TGHeaders
Imports OblaTec.BW2Browser.Controls.Grid.TGNodes
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Controls.Grid.Designer
Imports System.Xml
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Controls.Grid.Formatting.BorderFormat
Imports System.Drawing.Drawing2D
Imports OblaTec.BW2Browser.Skin

Namespace Controls
Partial Public Class TreeGrid
    Inherits Forms.Control

    Implements Forms.IScrollable
    Implements IFilterable
    Implements Infos.IUpdatableGridInfo

    ''' <summary>
    ''' Draws the visible rows in order. An exception on one row is traced and the loop moves on to
    ''' the next row, so one bad row does not stop the paint.
    ''' </summary>
    Private Sub DrawDataNormal(Draw As Forms.Drawing)
        ' The full drawable area. Columns from m_FixColumns onward clip to it, while the fixed
        ' columns clip to m_DataRect.
        Dim rect As Rectangle = GetDrawableRectangle()

        ' Runs once per paint, before any row header or cell in the loop is drawn.
        CalculateMeasuresPositionAndSize(Draw)

        For y As Integer = 0 To m_VisibleRowsHeaders.Count - 1
            Dim head, RowHeader As TGHeaders.TGHeader, PosVert As BorderDrawPos

            head = Nothing
            RowHeader = m_VisibleRowsHeaders(y)
            PosVert = BorderDrawPos.Middle
            ' Begin is added when this row is the first child of the root node m_RowNodes(0),
            ' which gives the top row its leading border edge.
            If RowHeader.m_FieldIndex = m_RowNodes(0).Children(0) Then
                PosVert = PosVert Or BorderDrawPos.Begin
            End If
            ' End is added when the root has no children or this is m_LastRowNodeIndex. A single
            ' row can therefore carry Middle, Begin and End together.
            If m_RowNodes(0).ChildCount = 0 OrElse RowHeader.m_FieldIndex = m_LastRowNodeIndex Then
                PosVert = PosVert Or BorderDrawPos.End
            End If

            ' Rows with an empty node key are drawn cell by cell. Any other key draws the row as a
            ' group header with text, a glyph and measures.
            If RowHeader.m_Node.Key = "" Then
                Dim MatchRules As ArrayList
                Try
                    ' The row background comes from the record that the row's DataLink points to.
                    ' It is passed to every cell as the row selection brush, and the column brush
                    ' stays Nothing.
                    Dim RowBackBrush As System.Drawing.Brush = GetFocusBrush(m_RowNodes(RowHeader.m_FieldIndex).DataLink)
                    Dim RowSelBrush As System.Drawing.Brush = Nothing
                    Dim clipRect As Rectangle, PosHori As BorderDrawPos

                    '-- Get the first rule list that match the cell (Row+Col headers)
                    MatchRules = GetMatchingRules(RowHeader.m_Node)
                    '-- For each col 
                    For x As Integer = 0 To m_VisibleColumnsHeaders.Count - 1
                        ' Starts each column from the data rectangle. Only columns at or after
                        ' m_FixColumns widen to the full drawable rect.
                        clipRect = m_DataRect
                        If x >= m_FixColumns Then clipRect = rect

                        '-- Draw the cells 
                        head = m_VisibleColumnsHeaders(x)
                        ' GetHorizontalPosition gives the border position flags for column x in
                        ' the visible run.
                        PosHori = GetHorizontalPosition(x)

                        ' Rules are matched once per row above, then combined here with each
                        ' column header, so the rule lookup is not repeated for every cell.
                        Dim AdditionalFormats As DataRowFormat() = GetAdditionalFormats(RowHeader.m_Node, head, MatchRules)

                        '-- Draw the cell
                        DrawDataCellNormal(RowHeader, head, Draw, clipRect, AdditionalFormats, RowBackBrush, RowSelBrush, PosHori, PosVert, 0)
                    Next x

                    ' For Other, Up or Down key handling, the row whose node index equals
                    ' m_KeyPressedNodeIndex is stored in m_KeyPressedRowHeader during this pass.
                    Select Case m_KeyPressed
                        Case KeyPressed.Other, KeyPressed.Up, KeyPressed.Down
                            If m_KeyPressedNodeIndex = RowHeader.m_Node.Index Then
                                m_KeyPressedRowHeader = RowHeader
                            End If
                    End Select
                Catch ex As Exception
                    TraceError(ex)
                Finally
                    ' Runs even when drawing throws, so rules from GetMatchingRules are released.
                    ' MatchRules is still Nothing if the exception came before the lookup.
                    DisposeTemporaryRules(MatchRules)
                End Try
            Else
                Dim MatchRules As ArrayList
                Try
                    ' The group text is the node's SortKey formatted with the grouping header one
                    ' level up. A node at Level 1 uses m_RowGCHeaders(0). Rules are then matched
                    ' against this text.
                    Dim FormattedText As String = GetFormattedText(CStr(RowHeader.m_Node.SortKey), m_RowGCHeaders(RowHeader.m_Node.Level - 1).ValueFormat)
                    '-- Get the first rule list that match the header
                    MatchRules = GetMatchingRules(RowHeader.m_Node, FormattedText)

                    '-- Additional Formats
                    Dim AdditionalFormats As DataRowFormat() = GetAdditionalFormats(RowHeader.m_Node, Nothing, MatchRules)

                    '-- Draw the row header
                    DrawDataHeader(RowHeader, Draw, PosVert, AdditionalFormats)
                Catch ex As Exception
                    TraceError(ex)
                Finally
                    DisposeTemporaryRules(MatchRules)
                End Try
            End If
        Next y
    End Sub

    ''' <summary>
    ''' Draws one data cell where RowHeader and ColHeader cross. It draws nothing when the row's
    ''' DataLink is outside the table, and LeftOff shifts the content to the right.
    ''' </summary>
    Private Sub DrawDataCellNormal(ByVal RowHeader As TGHeader, ByVal ColHeader As TGHeaders.TGHeader,
                                ByVal Draw As Forms.Drawing, ByVal ClipRect As Rectangle,
                                ByVal AdditionalFormats As DataRowFormat(),
                                ByVal RowSelectionBrush As System.Drawing.Brush, ByVal ColSelectionBrush As System.Drawing.Brush,
                                ByVal PosHori As BorderDrawPos, ByVal PosVert As BorderDrawPos,
                                Optional ByVal LeftOff As Integer = 0)

        ' The renderer merges the column node, row node and the extra formats from matched rules.
        ' It is disposed at the end of the method.
        Dim format As Grid.Formatting.FormatRenderer = m_Formatting.GetCellRenderer(ColHeader.m_Node, RowHeader.m_Node, AdditionalFormats)
        Dim iRecord As Integer = m_RowNodes(RowHeader.m_FieldIndex).DataLink

        ' A negative or too-large record index skips all drawing. Only the renderer disposal below
        ' still runs.
        If iRecord >= 0 AndAlso iRecord < m_Table.RowCount Then
            ' Stripes follow the record index, not the visible row position. Record 3 gets the
            ' alternating brush and record 4 does not.
            If iRecord Mod 2 <> 0 AndAlso m_AlternatingRowBrush IsNot Nothing Then
                format.m_AlternatingRowBrush = m_AlternatingRowBrush
            End If

            '-- The cel rect 
            '-- this rect is: for x the col rect x and for y the row rect y + row rect height
            '-- so the top of the cell rect correspond to the top of the row header rect
            '-- and the left of the cell rect correspond to teh left of the col header, but the hight of the cell rect is equal to the height of the row header
            '-- it is stull define like this to made the caculation of the cells position/size and the caclulation of the rect valid when the col and row are expanded
            Dim rectCell As New Rectangle(ColHeader.m_Rect.Left, RowHeader.m_Rect.Top, ColHeader.m_Rect.Width, RowHeader.m_Rect.Height)
            ' The cell width comes from GetColumnWidth for this row/column pair and can differ
            ' from the column header's own width.
            rectCell.Width = GetColumnWidth(ColHeader, RowHeader)

            '-- the datarow format
            If ColHeader.m_PictureBehaviour = PictureBehaviour.none Then
                '-- draw a value
                Dim FormattedText As String, Value As Object

                ' The raw value is read first. In hierarchical style it may then be replaced for
                ' calculated columns.
                Value = m_Table.GetValue(iRecord, ColHeader.m_FieldIndex)
                If m_Style = StyleTypes.Hierarchical Then
                    If ColHeader.ToCalculate Then
                        ' For a parent row with children, a calculated column shows blank when
                        ' m_CalculateEmpty is set. Otherwise it shows the node's own LocalValue
                        ' for that field.
                        If RowHeader.m_Node.ChildCount > 0 Then
                            If ColHeader.m_CalculateEmpty Then
                                Value = ""
                            Else
                                Value = m_RowNodes(RowHeader.m_FieldIndex).LocalValue(ColHeader.m_FieldIndex)
                            End If
                        End If
                        ' If the flag column m_HierarchicalIsParentColumn is present and this
                        ' record's flag equals 2, the calculated value is blanked whatever was
                        ' chosen above.
                        If m_Table.Columns(m_HierarchicalIsParentColumn) AndAlso iRecord >= 0 AndAlso iRecord < m_Table.RowCount AndAlso CInt(m_Table.GetValue(iRecord, m_HierarchicalIsParentColumn)) = 2 Then
                            Value = ""
                        End If
                    End If
                End If
                '-- Creates the rect that will serve as the cliping area
                Dim rngClip As New Region(Rectangle.Intersect(rectCell, ClipRect))

                '-- A hack for idlists... if its an id list then calltags draw function here
                If IsIDList(ColHeader.FieldName) AndAlso CStr(Value) <> "" Then
                    ' A non-empty value in an ID-list column is drawn as tags inside the
                    ' intersected clip region instead of as text.
                    DrawTags(Draw, format, ColHeader, RowHeader, rectCell, PosHori, PosVert, RowSelectionBrush, rngClip)
                Else
                    ' Only the visible part of the cell counts, so GetFormattedText can fit the
                    ' text to the space actually shown.
                    Dim clipWidth As Integer = Rectangle.Intersect(rectCell, ClipRect).Width
                    If Draw.Font.Bold Then
                        ' Bold text is given less room: a clip width of 100 becomes 100 / 1.1333,
                        ' stored back as the integer 88.
                        clipWidth /= 1.1333
                    End If
                    FormattedText = GetFormattedText(Value, ColHeader.ValueFormat, clipWidth)
                    DrawText(Draw, format, ColHeader, RowHeader, rectCell, FormattedText, LeftOff, PosHori, PosVert, RowSelectionBrush, ColSelectionBrush, rngClip)
                End If
                ' The clip region is created per cell, so it is disposed right after the cell is
                ' drawn.
                rngClip.Dispose()
            Else
                '-- draw a picture
                Dim Icon As Bitmap
                Dim rngClip As Region

                Icon = GetPicture(ColHeader, RowHeader)
                ' Picture cells clip to the whole ClipRect, not to its intersection with the cell
                ' rectangle as text cells do.
                rngClip = New Region(ClipRect)
                format.Draw(Draw, rectCell, Icon, ColHeader.m_Alignment, LeftOff, 0, RowSelectionBrush, ColSelectionBrush, PosHori, PosVert, rngClip)
                rngClip.Dispose()
            End If
        End If
        format.Dispose()
    End Sub


    ''' <summary>
    ''' OLAP style has its own column header layout. Every other style uses the normal single-row
    ''' header band.
    ''' </summary>
    Private Sub DrawColumns(Draw As Forms.Drawing)
        Select Case m_Style
            Case StyleTypes.OLAP
                DrawColumnsOLAP(Draw)
            Case Else
                DrawColumnsNormal(Draw)
        End Select
    End Sub
    Private Sub DrawColumnsOLAP(Draw As Forms.Drawing)
        ' Without column nodes, nothing is drawn, not even the background.
        If Not m_ColNodes.Count = 0 Then
            Dim clipRect As New Region(m_HeadersRect)
            Try
                '-- Draw the backgrounbd abovecols header
                Draw.Brush = m_ContainerBackBrush
                ' The whole header area is filled before the clip is set, so gaps between headers
                ' show the container background.
                Draw.FillRectangle(m_HeadersRect)

                '-- Draw the col headers
                Draw.SetClip(clipRect)
                For cc As Integer = 0 To m_VisibleColumnsHeaders.Count - 1
                    Dim PosHori As BorderFormat.BorderDrawPos = BorderFormat.BorderDrawPos.Middle, head As TGHeader
                    head = m_VisibleColumnsHeaders(cc)
                    ' Begin marks the first child of a parent. The index-0 node gets both Begin
                    ' and End, so it is drawn as a complete run of its own.
                    If head.m_Node.Index = 0 OrElse head.m_Node.Index = m_ColNodes(head.m_Node.ParentIndex).Children(0) Then
                        PosHori = PosHori Or BorderFormat.BorderDrawPos.Begin
                    End If
                    If head.m_Node.Index = 0 OrElse head.m_Node.Index = m_ColNodes(head.m_Node.ParentIndex).Children(m_ColNodes(head.m_Node.ParentIndex).ChildCount - 1) Then
                        PosHori = PosHori Or BorderFormat.BorderDrawPos.End
                    End If
                    DrawHeaderOLAPCol(m_VisibleColumnsHeaders(cc), Draw, PosHori, 0)
                Next cc
            Finally
                ' The clip is reset and the region disposed even if a header fails to draw.
                Draw.ResetClip()
                clipRect.Dispose()
            End Try
        End If
    End Sub

    Private Sub DrawColumnsNormal(Draw As Forms.Drawing)
        ' Goes right to left, so where header rectangles overlap, the left header is painted last
        ' and stays on top.
        For cc As Integer = m_VisibleColumnsHeaders.Count - 1 To 0 Step -1
            Dim head As TGHeader = m_VisibleColumnsHeaders(cc)

            '-- Draw The header normal brackground
            Dim PosHori As BorderFormat.BorderDrawPos = BorderFormat.BorderDrawPos.Middle
            If cc = 0 Then
                PosHori = PosHori Or BorderFormat.BorderDrawPos.Begin
            End If
            If cc = m_VisibleColumnsHeaders.Count - 1 Then
                PosHori = PosHori Or BorderFormat.BorderDrawPos.End
            End If
            ' A sort marker is shown when the header has a positive sort index or its sort comes
            ' from an order-by.
            Dim DrawSortIndex As Boolean = (head.m_SortIndex > 0 OrElse head.m_SortFromOrderBy)
            DrawHeader(head, Draw, PosHori, DrawSortIndex, True, "col")
        Next cc


        If m_VisibleColumnsHeaders.Count > 0 Then
            ' The region starts infinite and is narrowed to the header band across the data width,
            ' so fillers cannot spill outside it.
            Dim rngInfClip As New Region(), x As Integer
            Try
                Dim visCol As TGHeader = m_VisibleColumnsHeaders(0)

                rngInfClip.MakeInfinite()
                rngInfClip.Intersect(New Rectangle(m_DataRect.X, visCol.m_Rect.Top, m_DataRect.Width, visCol.m_Rect.Height))
                Draw.SetClip(rngInfClip)

                ' An indent filler is needed when columns autosize, the style is not OLAP, and row
                ' grouping headers exist.
                Dim drawIndent As Boolean = AutosizeColumns AndAlso Not m_Style = StyleTypes.OLAP AndAlso m_RowGCHeaders.Count > 0

                '-- Draw the background before the first header
                If visCol.m_Rect.Left > m_DataRect.Left OrElse drawIndent Then
                    ' The filler width defaults to the gap between the data area's left edge and
                    ' the first visible header.
                    x = visCol.m_Rect.Left - m_DataRect.Left
                    If drawIndent Then
                        ' With indentation, the width comes from the row indention table instead.
                        ' For example, an upper bound of 3 uses GetRowIndention(2) - 1.
                        x = GetRowIndention(m_RowIndentions.GetUpperBound(0) - 1) - 1
                    End If
                    Dim rect As New Rectangle(m_DataRect.Left, visCol.m_Rect.Top, x, visCol.m_Rect.Height)
                    Skin.ControlSkin.DrawHeaderBackground(Draw, rect, ControlState.Normal, 0, HeaderSubType.Grid, "")
                    Skin.ControlSkin.DrawBorder(Draw, rect, ControlState.Normal, BorderStyle.BorderHeader)
                End If

                '-- Draw the background after the last header
                If m_VisibleColumnsHeaders(m_VisibleColumnsHeaders.Count - 1) Is m_ColumnHeaders(m_ColumnHeaders.Count - 1) OrElse
                            (AutosizeColumns AndAlso Not m_Style = StyleTypes.OLAP) Then

                    ' The filler spans from the last header's right edge to the data area's right
                    ' edge. A data right of 800 and a header right of 650 give 150 px.
                    Dim lastcol As TGHeader = m_VisibleColumnsHeaders(m_VisibleColumnsHeaders.Count - 1)
                    Dim rect As New Rectangle(lastcol.m_Rect.Right, lastcol.m_Rect.Top, m_DataRect.Right - lastcol.m_Rect.Right, lastcol.m_Rect.Height)
                    Skin.ControlSkin.DrawHeaderBackground(Draw, rect, ControlState.Normal, 0, HeaderSubType.Grid, "")
                    Skin.ControlSkin.DrawBorder(Draw, rect, ControlState.Normal, BorderStyle.BorderHeader)
                End If
            Catch
            Finally
                ' The header-band clip must be removed before later painting, which expects an
                ' unclipped surface.
                Draw.ResetClip()
                rngInfClip.Dispose()
            End Try
        End If
    End Sub

    '-- draw Micromenu Normal Header
    Private Sub DrawHeaders(ByVal h As TGHeaders, ByVal Draw As Forms.Drawing, ByVal ClipRect As Rectangle, ByVal FormatKey As String, StandAlone As Boolean, Optional DrawSort As Boolean = True, Optional Aggregation As String = "", Optional DrawFilter As Boolean = False)
        ' Draws every header in h inside ClipRect with the given format key. When not standalone,
        ' the first header gets Begin and the last gets End.
        Dim rngClip As Region
        Dim PosHori As BorderDrawPos

        rngClip = New Region(ClipRect)
        Try
            Draw.SetClip(rngClip)
            For hh As Integer = 0 To h.Count - 1
                PosHori = BorderDrawPos.Middle
                ' Standalone headers stay Middle only, so each is drawn without the edges of a
                ' joined run.
                If StandAlone Then
                    PosHori = BorderDrawPos.Middle
                Else
                    If hh = 0 Then
                        PosHori = PosHori Or BorderDrawPos.Begin
                    End If
                    If hh = h.Count - 1 Then
                        PosHori = PosHori Or BorderDrawPos.End
                    End If
                End If

                ' Passes False where DrawColumnsNormal passes True, and forwards the sort,
                ' aggregation and filter options unchanged.
                DrawHeader(h(hh), Draw, PosHori, DrawSort, False, FormatKey, Aggregation, DrawFilter)
            Next hh
        Finally
            Draw.ResetClip()
            rngClip.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Draws the values of every column marked m_Indent into the row header rectangle with the
    ''' "outhead" renderer. Matched rules, if any, add extra formats.
    ''' </summary>
    Private Sub DrawOutlookHeaderHierarchal(RowHeader As TGHeaders.TGHeader, Draw As Forms.Drawing, Rules As ArrayList,
                                                PosVert As BorderDrawPos)
        Dim format As FormatRenderer
        Dim PosHori As BorderDrawPos
        Dim indention As Integer

        ' With no rules, the renderer is built from the row node alone.
        If Rules Is Nothing OrElse Rules.Count <= 0 Then
            '-- Création du design du Control
            format = m_Formatting.GetHeaderRenderer("outhead", RowHeader.m_Node, Nothing)
        Else
            '-- Création du design du Control
            Dim AdditionalFormats As DataRowFormat() = GetAdditionalFormats(RowHeader.m_Node, Nothing, Rules)
            format = m_Formatting.GetHeaderRenderer("outhead", RowHeader.m_Node, AdditionalFormats)
        End If


        '-- draw a button
        PosHori = BorderDrawPos.Middle
        ' The indention stays 1 for every column. The clip X shift is therefore 0 and the text
        ' offset is 1.
        indention = 1

        For cc As Integer = 0 To m_ColumnHeaders.Count - 1
            Dim ch As TGHeaders.TGHeader = m_ColumnHeaders(cc)
            If ch.m_Indent Then
                '-- calculate the indention
                Dim FormattedText As String

                ' Each value is read from the record behind the row's DataLink, using the indented
                ' column's field index.
                Dim clipRect As Rectangle = RowHeader.m_Rect
                clipRect.X += (indention - 1)
                '-- Get the Formatted text
                FormattedText = GetFormattedText(m_Table.GetValue(m_RowNodes(RowHeader.m_FieldIndex).DataLink, ch.m_FieldIndex),
                                        ch.ValueFormat)
                '-- Draw the text
                DrawText(Draw, format, ch, RowHeader, clipRect, FormattedText, indention, PosHori, PosVert, Nothing, Nothing, Nothing)
            End If
        Next cc
        ' This method disposes the renderer itself, outside any Finally.
        format.Dispose()
    End Sub

    Private Sub DrawDataHeader(ByVal h As TGHeader, ByVal Draw As Forms.Drawing, ByVal PosVert As BorderDrawPos, AdditionalFormats As DataRowFormat())
        Dim format As FormatRenderer
        Dim PosHori As BorderDrawPos
        Dim indention As Integer
        ' The shared default header font color is saved. It is swapped for the skin's cell font
        ' color when the border is flat, and restored in Finally so later headers see the
        ' original.
        Dim SaveFontColor = m_Formatting.DefaultFormat.Header.Font.Fill.Color1
        Try
            If m_Formatting.DefaultFormat.Header.Border.Draw3D = False Then
                m_Formatting.DefaultFormat.Header.Font.Fill.Color1 = Skin.ControlSkin.GridCellFontBrushColor
            End If
            '-- Création du design du Control
            format = m_Formatting.GetHeaderRenderer("datahead", h.m_Node, AdditionalFormats)

            '-- draw a button
            PosHori = BorderDrawPos.Middle
            ' The 16 px indention leaves room for the expand or collapse glyph drawn at the
            ' rectangle's left edge.
            indention = 16

            '-- calculate the indention
            Dim FormattedText As String
            Dim Icon As Bitmap
            ' The grouping header for this node's level decides whether the group is shown as
            ' formatted text or as a picture.
            Dim head As TGHeader = m_RowGCHeaders(h.m_Node.Level - 1)
            If head.m_PictureBehaviour = PictureBehaviour.none Then
                '-- Get the Formatted text
                FormattedText = GetFormattedText(h.m_Node.SortKey, head.ValueFormat)
                '-- Draw the text
                format.Draw(Draw, h.m_Rect, FormattedText, TextAlignment.Left, indention, 0, Nothing, Nothing, PosHori, PosVert)
            Else
                '-- Get the picture
                Icon = GetPicture(head, h.m_Node.SortKey)
                '-- Draw the icon
                format.Draw(Draw, h.m_Rect, Icon, TextAlignment.Left, indention, 0, Nothing, Nothing, PosHori, PosVert)
            End If

            ' An expanded node shows the collapse glyph. A collapsed node shows the expand glyph,
            ' with a no-focus fill behind it when IsAnyChildSelected reports a selection under the
            ' first child.
            If h.m_Node.Expanded Then
                Draw.DrawPicture(New Point(h.m_Rect.Left, h.m_Rect.Top + 1), m_PicCollapse)
            Else
                If h.m_Node.ChildCount > 0 AndAlso IsAnyChildSelected(h.m_Node.Children(0)) Then
                    ' The fill is inset 3 px from the rectangle's corner and is 5 px smaller than
                    ' the expand glyph in each direction.
                    Draw.GetGraphics.FillRectangle(Me.m_CurrentNoFocusBrush, h.m_Rect.Left + 3, h.m_Rect.Top + 3, m_PicExpand.Size.Width - 5, m_PicExpand.Size.Height - 5)
                End If
                Draw.DrawPicture(New Point(h.m_Rect.Left, h.m_Rect.Top + 1), m_PicExpand)
            End If

            '-- draw the measures of the header
            DrawDataHeaderMeasures(h, Draw, PosHori, PosVert, indention)
        Finally
            format.Dispose()
            m_Formatting.DefaultFormat.Header.Font.Fill.Color1 = SaveFontColor
        End Try
    End Sub

    ''' <summary>
    ''' Draws one OLAP header with the renderer for FormatKey. DrawPos is used as the horizontal
    ''' position for "col" and the vertical position for "row".
    ''' </summary>
    Private Sub DrawHeaderOLAP(ByVal FormatKey As String, ByVal h As TGHeaders.TGHeader, ByVal Draw As Forms.Drawing, ByVal DrawPos As BorderFormat.BorderDrawPos, Optional ByVal YOffset As Integer = 0)
        Dim format As FormatRenderer
        Dim indention As Integer

        '-- Création du design du Control
        format = m_Formatting.GetHeaderRenderer(FormatKey, h.m_Node, Nothing)
        indention = 0
        ' Nodes with children, and the index-0 node, get a 16 px indent. The same test below draws
        ' the glyph into that space.
        If h.m_Node.ChildCount > 0 OrElse h.m_Node.Index = 0 Then
            indention += 16
        End If

        Dim align As TextAlignment = TextAlignment.Left
        ' Alignment comes from the sub-header at Level - 1 when that index exists. A Level 2 node
        ' with three headers uses m_Headers(1); otherwise the text is left aligned.
        If Not h.m_Headers Is Nothing AndAlso h.m_Headers.Count > 0 Then
            Dim colLevel As Integer = h.m_Node.Level
            If colLevel - 1 >= 0 AndAlso colLevel - 1 < h.m_Headers.Count Then
                align = h.m_Headers(colLevel - 1).m_Alignment
            End If
        End If
        Dim Caption As String = h.Caption
        ' The expanded index-0 node shows the caption for the "total" key instead of its own
        ' caption.
        If h.m_Node.Index = 0 Then
            If h.m_Node.Expanded Then
                Caption = GetCaptionByKey("total")
            End If
        End If
        ' Column headers pass DrawPos as horizontal with Middle vertical, plus m_DataRect.Y. Row
        ' headers swap the two positions.
        If FormatKey = "col" Then
            format.DrawOLAPCol(Draw, h, Caption, align, indention, YOffset, DrawPos, BorderDrawPos.Middle, m_DataRect.Y)
        Else
            format.DrawOLAPRow(Draw, h, Caption, align, indention, YOffset, BorderDrawPos.Middle, DrawPos)
        End If

        If h.m_Node.ChildCount > 0 OrElse h.m_Node.Index = 0 Then
            If h.m_Node.Expanded Then
                Draw.DrawPicture(h.m_Rect.Location, m_PicCollapse)
            Else
                Draw.DrawPicture(h.m_Rect.Location, m_PicExpand)
            End If
        End If

        format.Dispose()
    End Sub

    ''' <summary>
    ''' Column variant: fixes the format key to "col".
    ''' </summary>
    Private Sub DrawHeaderOLAPCol(h As TGHeader, Draw As Forms.Drawing, PosHori As BorderFormat.BorderDrawPos, Optional ByVal YOffset As Integer = 0)
        DrawHeaderOLAP("col", h, Draw, PosHori, YOffset)
    End Sub

    ''' <summary>
    ''' Row variant: fixes the format key to "row", with the position passed as vertical.
    ''' </summary>
    Private Sub DrawHeaderOLAPRow(ByVal h As TGHeader, ByVal Draw As Forms.Drawing, ByVal PosVert As BorderFormat.BorderDrawPos, Optional ByVal YOffset As Integer = 0)
        DrawHeaderOLAP("row", h, Draw, PosVert, YOffset)
    End Sub

    '-- draw the measure of a header (Non movable)
    '-- Draw Datagrid Normal Measure Header
    Private Function DrawDataHeaderMeasure(ByVal Draw As Forms.Drawing, ByVal X As Integer, ByVal Y As Integer, ByVal Text As String, Optional ByVal Icon As Bitmap = Nothing) As Integer
        ' Draws an optional icon and the text, then returns the X where the next measure starts.
        ' The icon adds 16, and the text advances by its width plus 2 if wider than
        ' m_MeasuresWidthNormal, otherwise by that fixed width. With a width of 60, a 75 px text
        ' adds 77 and a 40 px text adds 60.
        Dim textWidth As Integer
        If Not Icon Is Nothing Then
            Draw.DrawPicture(New Point(X, Y + 1), Icon)
            X += 16
        End If
        Draw.DrawString(X, Y + m_HeaderTextOffset.Y, Text)
        textWidth = CInt(Draw.GetTextWidth(Text))
        If textWidth > m_MeasuresWidthNormal Then
            X += textWidth + 2
        Else
            X += m_MeasuresWidthNormal
        End If

        Return X
    End Function

    '-- draw Datagrid Normal Measure Cell
    Private Sub DrawDataHeaderMeasure(ByVal Draw As Forms.Drawing, ByVal ColHeader As TGHeaders.TGHeader, ByVal X As Integer, ByVal Y As Integer, ByVal Text As String, ByVal PosHori As BorderFormat.BorderDrawPos, ByVal PosVert As BorderFormat.BorderDrawPos,
                        ByVal ClipRect As Rectangle, Optional ByVal Icon As Bitmap = Nothing)

        '-- Draw Text only if it's not empty
        If Text <> "" Then
            ' Only non-empty text is drawn. The infinite region intersected with ClipRect leaves a
            ' clip equal to ClipRect.
            Dim rngInfClip As New Region, rngClip As Region
            Dim format As Grid.Formatting.FormatRenderer = Nothing
            Dim rectCell As Rectangle

            rngClip = New Region(ClipRect)
            Try
                '-- reset the clip region
                rngInfClip.MakeInfinite()

                '-- set the clip region to the rect passed in paramater
                If Not rngClip Is Nothing Then
                    rngInfClip.Intersect(rngClip)
                End If
                Draw.SetClip(rngInfClip)

                ' The cell renderer is built with m_FormatMeasureHeader as its only extra format,
                ' and no row node.
                format = m_Formatting.GetCellRenderer(ColHeader.m_Node, Nothing, New DataRowFormat() {Me.m_FormatMeasureHeader})

                ' The cell runs from X to the column header's right edge. A right edge of 300 and
                ' an X of 220 give 80 px.
                rectCell = New Rectangle(X, Y + m_HeaderTextOffset.Y, ColHeader.m_Rect.Right - X, ColHeader.m_Rect.Height)

                If Not Icon Is Nothing Then
                    ' The icon overload receives 0 as its last argument, while the text-only call
                    ' below receives -1.
                    format.Draw(Draw, rectCell, Icon, Text, ColHeader.m_Alignment, 0, 0, Nothing, Nothing, PosHori, PosVert, rngClip, 0)
                Else
                    format.Draw(Draw, rectCell, Text, ColHeader.m_Alignment, 0, 0, Nothing, Nothing, PosHori, PosVert, rngClip, -1)
                End If
            Finally
                '-- Restore the clip region
                Draw.ResetClip()
                ' Both regions and the renderer are released in Finally, after the clip has been
                ' reset.
                rngInfClip.Dispose()
                If Not rngClip Is Nothing Then
                    rngClip.Dispose()
                End If
                If Not format Is Nothing Then
                    format.Dispose()
                End If
            End Try
        End If
    End Sub

End Class
End Namespace
