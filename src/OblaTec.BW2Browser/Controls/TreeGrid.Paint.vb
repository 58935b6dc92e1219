' Paints the overlays and special cell contents of the tree grid, and handles its edit-mode hooks.
' Group header rows get their aggregate measure texts, either clipped into each measure column or
' as one run of texts. OnPaint draws drag feedback only while a header move or a hierarchical row
' move is active; the row move goes through DrawMoveRowHierarchal, which draws each visible
' column's cell of the dragged row with DrawDataCellMoving. Most overlay coordinates are shifted
' by Position and then down by Container.PageRowsAreaHeight. DrawDataHeaderMeasures changes the
' shared default cell border sizes while it draws and restores them afterwards.
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Controls.Grid
Imports OblaTec.BW2Browser.Controls.Grid.Formatting
Imports OblaTec.BW2Browser.Controls.Design

Namespace Controls
Partial Public Class TreeGrid
    Inherits OblaTec.BW2Browser.Forms.Control
    Implements OblaTec.BW2Browser.Forms.IScrollable, IFilterable, OblaTec.BW2Browser.Infos.IUpdatableGridInfo
#Region "Declarations"

#End Region
#Region "Events"
#End Region
#Region "Properties"
#End Region
#Region "Constructors"
#End Region
#Region "Methods"
#Region "Change Methods"
#End Region
#Region "Paint"
    ''' <summary>
    ''' Draws the count, sum, average, max and min values of group header h. In clipped mode each
    ''' value is placed at its own measure column. Otherwise all values are drawn one after another
    ''' from a fixed start, and each draw call returns the x where the next text begins.
    ''' </summary>
    Private Sub DrawDataHeaderMeasures(ByVal h As Grid.TGHeaders.TGHeader, ByVal Draw As Forms.Drawing, ByVal PosHori As Formatting.BorderFormat.BorderDrawPos, ByVal PosVert As Formatting.BorderFormat.BorderDrawPos, ByVal LeftOffset As Integer)
        ' Without measure headers nothing is drawn in either mode.
        If m_MeasuresHeadersNormal.Count > 0 Then
            If m_ClipMeasureToColumn Then
                'Draw Header with "Clipping"
                Dim leftborder As Integer = m_Formatting.DefaultFormat.Cell.Border.LeftBorderSize
                Dim rightborder As Integer = m_Formatting.DefaultFormat.Cell.Border.RightBorderSize
                Dim topborder As Integer = m_Formatting.DefaultFormat.Cell.Border.UpperBorderSize
                Dim lowerborder As Integer = m_Formatting.DefaultFormat.Cell.Border.LowerBorderSize
                Dim middleHorzBorder As Integer = m_Formatting.DefaultFormat.Cell.Border.MiddleHorizontalBorderSize
                Dim middleVertBorder As Integer = m_Formatting.DefaultFormat.Cell.Border.MiddleVerticalBorderSize

                Try
                    ' Kein padding bei clipped measures
                    m_Formatting.DefaultFormat.Cell.Border.LeftBorderSize = 0
                    m_Formatting.DefaultFormat.Cell.Border.UpperBorderSize = 0
                    m_Formatting.DefaultFormat.Cell.Border.LowerBorderSize = 0
                    m_Formatting.DefaultFormat.Cell.Border.RightBorderSize = 0
                    m_Formatting.DefaultFormat.Cell.Border.MiddleHorizontalBorderSize = 0
                    m_Formatting.DefaultFormat.Cell.Border.MiddleVerticalBorderSize = 0

                    Dim r As Rectangle = GetDrawableRectangle()
                    ' The start x is after the header's own label: 16 pixels when the header shows
                    ' a picture, otherwise the width of its formatted sort key. Then the header's
                    ' left edge and the level indentation are added. Example: text width 40, left
                    ' 100, indentation 20 gives 160. A measure column starting at 120 is drawn at
                    ' 160; one starting at 200 stays at 200.
                    Dim index As Integer = 16
                    If h.m_PictureBehaviour = PictureBehaviour.none Then
                        Dim Text As String = GetFormattedText(h.m_Node.SortKey, h.ValueFormat(False), -1, False)
                        index = CInt(Draw.GetTextWidth(Text))
                    End If

                    index += h.m_Rect.Left
                    index += GetRowIndention(h.m_Node.Level)

                    For i As Integer = 0 To m_MeasuresHeadersNormal.Count - 1
                        Dim ch As Grid.TGHeaders.TGHeader = m_MeasuresHeadersNormal.Item(i)

                        ' Only measure columns that are visible and also found by field name in
                        ' the visible column headers get a value.
                        If ch.IsVisible AndAlso m_VisibleColumnsHeaders.Exists(ch.FieldName) Then
                            Dim x As Integer = Math.Max(index, ch.m_Rect.Left)
                            ' The ElseIf chain draws only the first enabled aggregate per column,
                            ' in the order count, sum, average, max, min. The unclipped branch
                            ' below draws every enabled one.
                            If ch.m_CalculateCount Then
                                ' The count is read with measure index -1 and an empty format
                                ' instead of the column's measure and format.
                                Dim str As String = (GetCaptionByKey("Count") & " = ") & m_OLAPTable.GetDisplayValue(h.m_Node.Index, 0, -1, "", True)
                                DrawDataHeaderMeasure(Draw, ch, x, h.m_Rect.Top, str, PosHori, PosVert, r, Nothing)
                            ElseIf ch.m_CalculateSum Then
                                Dim value As String = m_OLAPTable.GetDisplayValue(h.m_Node.Index, 0, ch.m_MeasureIndex, ch.ValueFormat(False), True)
                                DrawDataHeaderMeasure(Draw, ch, x, h.m_Rect.Top, value, PosHori, PosVert, r, m_PicSum)
                            ElseIf ch.m_CalculateAverage Then
                                Dim value As String = m_OLAPTable.GetDisplayAverage(h.m_Node.Index, 0, ch.m_MeasureIndex, ch.ValueFormat(False))
                                DrawDataHeaderMeasure(Draw, ch, x, h.m_Rect.Top, value, PosHori, PosVert, r, m_PicAverage)
                            ElseIf ch.m_CalculateMax Then
                                Dim value As String = "Max = " & m_OLAPTable.GetDisplayMax(h.m_Node.Index, 0, ch.m_MeasureIndex, ch.ValueFormat(False))
                                DrawDataHeaderMeasure(Draw, ch, x, h.m_Rect.Top, value, PosHori, PosVert, r, Nothing)
                            ElseIf ch.m_CalculateMin Then
                                Dim value As String = "Min = " & m_OLAPTable.GetDisplayMin(h.m_Node.Index, 0, ch.m_MeasureIndex, ch.ValueFormat(False))
                                DrawDataHeaderMeasure(Draw, ch, x, h.m_Rect.Top, value, PosHori, PosVert, r, Nothing)
                            End If
                        End If
                    Next
                Finally
                    m_Formatting.DefaultFormat.Cell.Border.LeftBorderSize = leftborder
                    m_Formatting.DefaultFormat.Cell.Border.UpperBorderSize = topborder
                    m_Formatting.DefaultFormat.Cell.Border.LowerBorderSize = lowerborder
                    m_Formatting.DefaultFormat.Cell.Border.RightBorderSize = rightborder
                    m_Formatting.DefaultFormat.Cell.Border.MiddleHorizontalBorderSize = middleHorzBorder
                    m_Formatting.DefaultFormat.Cell.Border.MiddleVerticalBorderSize = middleVertBorder
                End Try
            Else
                ' Unclipped mode: texts start at the data area's left edge plus LeftOffset plus
                ' m_MeasuresOffsetNormal, and x advances by the value each draw returns.
                Dim x As Integer = m_DataRect.Left + LeftOffset + m_MeasuresOffsetNormal
                ' The count is drawn once, before all measures, and is switched by
                ' m_MeasuresCountNormal, not by any header's m_CalculateCount.
                If m_MeasuresCountNormal Then
                    Dim Text As String = (GetCaptionByKey("Count") & " = ") & m_OLAPTable.GetDisplayValue(h.m_Node.Index, 0, -1, "", True)
                    x = DrawDataHeaderMeasure(Draw, x, h.m_Rect.Top, Text, Nothing)
                End If

                For j As Integer = 0 To m_MeasuresHeadersNormal.Count - 1
                    Dim sh As Grid.TGHeaders.TGHeader = m_MeasuresHeadersNormal.Item(j)
                    ' Separate Ifs let one header show several aggregates. With sum and max
                    ' enabled, "(Caption) = value" and then "Max(Caption) = value" follow each
                    ' other. Column visibility is not checked in this branch.
                    If sh.m_CalculateSum Then
                        Dim Text As String = "(" & sh.Caption & ") = " & m_OLAPTable.GetDisplayValue(h.m_Node.Index, 0, sh.m_MeasureIndex, sh.ValueFormat(False), True)
                        x = DrawDataHeaderMeasure(Draw, x, h.m_Rect.Top, Text, m_PicSum)
                    End If
                    If sh.m_CalculateAverage Then
                        Dim Text As String = "(" & sh.Caption & ") = " & m_OLAPTable.GetDisplayAverage(h.m_Node.Index, 0, sh.m_MeasureIndex, sh.ValueFormat(False))
                        x = DrawDataHeaderMeasure(Draw, x, h.m_Rect.Top, Text, m_PicAverage)
                    End If
                    If sh.m_CalculateMax Then
                        Dim Text As String = "Max(" & sh.Caption & ") = " & m_OLAPTable.GetDisplayMax(h.m_Node.Index, 0, sh.m_MeasureIndex, sh.ValueFormat(False))
                        x = DrawDataHeaderMeasure(Draw, x, h.m_Rect.Top, Text, Nothing)
                    End If
                    If sh.m_CalculateMin Then
                        Dim Text As String = "Min(" & sh.Caption & ") = " & m_OLAPTable.GetDisplayMin(h.m_Node.Index, 0, sh.m_MeasureIndex, sh.ValueFormat(False))
                        x = DrawDataHeaderMeasure(Draw, x, h.m_Rect.Top, Text, Nothing)
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws only the drag overlays; the grid content is not painted here.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal g As System.Drawing.Graphics)
        Dim r As Rectangle
        ' Draw moving
        If m_Moving Then
            ' The header's source picks which area gets outlined. Source none returns at once,
            ' which also skips the row-move drawing at the end.
            Select Case m_DestHeader.Source
                Case HeaderSources.none
                    Return
                Case HeaderSources.Pool
                    r = m_PoolRect
                Case HeaderSources.RowGC
                    r = m_RowGCRect
                Case HeaderSources.ColGC
                    r = m_ColGCRect
                Case HeaderSources.Measures
                    r = m_MeasuresGCRect
                Case HeaderSources.Columns
                    r = m_HeadersRect
            End Select

            ' After mapping to surface coordinates, the rectangle is shrunk by one pixel in each
            ' direction. DrawRectangle paints width+1 by height+1 pixels, so the outline stays
            ' inside the area.
            r.Offset(Position)
            r.Y += Container.PageRowsAreaHeight
            r.Size = New System.Drawing.Size(r.Width - 1, r.Height - 1)
            g.DrawRectangle(m_MoveRectPen, r)

            If m_DestHeader.Header IsNot Nothing Then
                r = m_DestHeader.Header.m_Rect
                r.Offset(Position)
                r.Y += Container.PageRowsAreaHeight
                r.Size = New System.Drawing.Size(r.Width - 1, r.Height - 1)
                g.DrawRectangle(m_MoveRectPen, r)

                ' Half the triangle size. The "/" result is a Double that is rounded on
                ' assignment, so size 9 gives 4.5 and rounds to 4.
                Dim s As Integer = m_MoveTriangleSize / 2
                Dim pos As Point
                ' The arrows point at the header's left edge when inserting before it, otherwise
                ' at its last pixel column (Right - 1).
                If m_InsertBefore Then
                    pos = m_DestHeader.Header.m_Rect.Location
                Else
                    pos = New Point(m_DestHeader.Header.m_Rect.Right - 1, m_DestHeader.Header.m_Rect.Top)
                End If
                pos.Offset(Position.X, Position.Y + Container.PageRowsAreaHeight)

                ' Unterer Pfeil
                Dim tri As Drawing2D.GraphicsPath

                ' Triangle with its tip on the header's bottom edge and its base
                ' m_MoveTriangleSize lower. The point types 0, 1, 1 are one start point and two
                ' line points, and CloseAllFigures closes the third side.
                tri = New System.Drawing.Drawing2D.GraphicsPath(New Point() {
                    New Point(pos.X, pos.Y + m_DestHeader.Header.m_Rect.Height),
                    New Point(pos.X + s, pos.Y + m_DestHeader.Header.m_Rect.Height + m_MoveTriangleSize),
                    New Point(pos.X - s, pos.Y + m_DestHeader.Header.m_Rect.Height + m_MoveTriangleSize)
                }, New Byte() {0, 1, 1})
                tri.CloseAllFigures()
                g.FillPath(m_MoveTriangleBrush, tri)
                tri.Dispose()

                ' Oberer Pfeil
                tri = New System.Drawing.Drawing2D.GraphicsPath(New Point() {
                    New Point(pos.X, pos.Y - 1),
                    New Point(pos.X - s + 1, pos.Y - m_MoveTriangleSize),
                    New Point(pos.X + s, pos.Y - m_MoveTriangleSize)
                }, New Byte() {0, 1, 1})
                ' This arrow's tip is one pixel above the header top and its base lies
                ' m_MoveTriangleSize higher. The left base point is moved one pixel inward
                ' compared with the lower arrow.
                tri.CloseAllFigures()
                g.FillPath(m_MoveTriangleBrush, tri)
                tri.Dispose()
            End If
        End If

        ' Independent of the header-move overlay above; it is skipped only by the early Return.
        If m_MoveRowHierarchal Then DrawMoveRowHierarchal(g)
    End Sub

    ''' <summary>
    ''' Outlines the row currently targeted, in red, and draws a fading copy of the dragged row's
    ''' cells at its moved position.
    ''' </summary>
    Private Sub DrawMoveRowHierarchal(ByVal g As Graphics, Optional InDraw As Boolean = False)
        If m_MoveRowDest IsNot Nothing Then
            Dim r As Rectangle = m_DataRect
            ' Scroll bars are taken off the data area so the outline never covers them.
            If m_ScrollV.Visible Then r.Width -= m_ScrollV.Size.Width
            If m_ScrollH.Visible Then r.Height -= m_ScrollH.Size.Height
            r.Offset(Position)

            Dim dest As Rectangle = m_MoveRowDest.m_Rect
            dest.Width -= 1
            dest.Height -= 1
            dest.Offset(Position)
            dest.Y += Container.PageRowsAreaHeight
            ' The outline is clipped to the visible data area; parts of the target row outside it
            ' are not drawn.
            dest.Intersect(r)
            g.DrawRectangle(System.Drawing.Pens.Red, dest)
        End If

        ' The dragged row is found through the node of m_RowMouseDownHierarchal, so that field
        ' must be set whenever m_MoveRowHierarchal is.
        Dim index As Integer = m_RowMouseDownHierarchal.m_Node.Index
        Dim LinGrClient As Drawing2D.LinearGradientBrush
        Try
            Dim f As Font = m_CellFont
            ' A horizontal gradient across the drawing rectangle, used as the text brush, so the
            ' moving text fades from left to right. Its start and end colors are overridden by the
            ' colors of m_MoveRowBlend.
            LinGrClient = New Drawing2D.LinearGradientBrush(Me.DrawingRectangle.Location, New Point(Me.DrawingRectangle.Right, Me.DrawingRectangle.Top), Color.Black, Color.Transparent)
            LinGrClient.InterpolationColors = m_MoveRowBlend

            ' Fixed columns are drawn first and the rest after them; both loops pass the same
            ' arguments. Math.Min keeps the first loop within the visible columns when there are
            ' fewer of them than m_FixColumns.
            For i As Integer = 0 To Math.Min(m_VisibleColumnsHeaders.Count - 1, m_FixColumns - 1)
                Dim ch As TGHeaders.TGHeader = m_VisibleColumnsHeaders.Item(i)
                DrawDataCellMoving(g, ch, m_RowNodes.Item(index).DataLink, f, LinGrClient, New Point(0, 0))
            Next

            If m_VisibleColumnsHeaders.Count > m_FixColumns Then
                For i As Integer = m_FixColumns To m_VisibleColumnsHeaders.Count - 1
                    Dim ch As TGHeaders.TGHeader = m_VisibleColumnsHeaders.Item(i)
                    DrawDataCellMoving(g, ch, m_RowNodes.Item(index).DataLink, f, LinGrClient, New Point(0, 0))
                Next
            End If
        Finally
            LinGrClient.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Draws one column's text of the moving row, shifted by m_MoveRowPos and clipped to that
    ''' column's strip inside the visible data area.
    ''' </summary>
    Private Sub DrawDataCellMoving(ByVal g As System.Drawing.Graphics, ByVal ColHeader As Grid.TGHeaders.TGHeader, ByVal Datalink As Integer, ByVal Font As Font, ByVal FontBrush As System.Drawing.Brush, ByVal Offset As System.Drawing.Point)
        Dim Clip As Region = Nothing
        Try
            Dim cliprect As Rectangle = m_DataRect
            cliprect.Offset(Position)
            cliprect.Y += Container.PageRowsAreaHeight

            If m_ScrollV.Visible Then cliprect.Width -= m_ScrollV.Size.Width
            If m_ScrollH.Visible Then cliprect.Height -= m_ScrollH.Size.Height
            Clip = New Region(cliprect)

            ' The strip covers the whole data height at the column's shifted x position.
            ' Intersecting it with the data area also drops the scroll bars.
            Dim CellRect As Rectangle = New Rectangle(ColHeader.m_Rect.Left + m_MoveRowPos.X, m_DataRect.Top, ColHeader.m_Rect.Width, m_DataRect.Height)
            CellRect.Offset(Position)
            CellRect.Y += Container.PageRowsAreaHeight
            Clip.Intersect(CellRect)

            g.Clip = Clip

            ' Picture columns draw nothing while a row is moved.
            If ColHeader.m_PictureBehaviour = PictureBehaviour.none Then
                Dim Text As String = GetFormattedText(m_Table.GetValue(Datalink, ColHeader.m_FieldIndex), ColHeader.ValueFormat(False), -1, False)
                Dim textWidth As Single = g.MeasureString(Text, m_CellFont).Width

                Dim xOffset As Integer = 0
                Select Case ColHeader.m_Alignment
                    Case TextAlignment.Center
                        ' Example: column width 100, text width 40. Center gives offset 30; right
                        ' with m_TextOffset.X 3 gives 100 - 40 - 3 = 57; any other alignment uses
                        ' m_TextOffset.X.
                        xOffset = CInt(ColHeader.m_Rect.Width / 2 - textWidth / 2)
                    Case TextAlignment.Right
                        xOffset = ColHeader.m_Rect.Width - CInt(textWidth) - m_TextOffset.X
                    Case Else
                        xOffset = m_TextOffset.X
                End Select
                ' The row position comes only from m_MoveRowPos.Y; the column's Top is not used.
                Dim TextPos As Point = New Point(ColHeader.m_Rect.Left + xOffset, m_TextOffset.Y)
                TextPos.Offset(m_MoveRowPos.X, m_MoveRowPos.Y)
                TextPos.Offset(Position.X, Position.Y + Container.PageRowsAreaHeight)
                TextPos.Offset(Offset.X, Offset.Y)

                ' The layout box is 10 pixels wider than the measured text and 16 high. LineLimit
                ' keeps only lines that fit fully, and the trimming adds an ellipsis.
                Dim RectText As RectangleF = New RectangleF(TextPos.X, TextPos.Y, textWidth + 10, 16)

                Using sf As StringFormat = New StringFormat(StringFormatFlags.LineLimit)
                    sf.Trimming = StringTrimming.EllipsisCharacter
                    g.DrawString(Text, Font, FontBrush, RectText, sf)
                End Using
            End If
        Finally
            ' ResetClip clears all clipping on g; a clip set before this call is not restored.
            g.ResetClip()
            Clip.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Draws a cell's text through renderer RN with an optional prefix picture and postfix unit,
    ''' and returns LeftOffset moved past what was drawn, so callers can chain several texts.
    ''' Example: picture width 16 and text width 40 move it by 16 + 5 + 40 = 61.
    ''' </summary>
    Private Function DrawText(ByVal Draw As Forms.Drawing, ByVal RN As Formatting.FormatRenderer, ByVal ColHeader As Grid.TGHeaders.TGHeader, ByVal RowHeader As Grid.TGHeaders.TGHeader, ByVal Rect As System.Drawing.Rectangle, ByVal Text As String, ByVal LeftOffset As Integer, ByVal PosHori As Formatting.BorderFormat.BorderDrawPos, ByVal PosVert As Formatting.BorderFormat.BorderDrawPos, Optional ByVal RowSelectionBrush As System.Drawing.Brush = Nothing, Optional ByVal ColSelectionBrush As System.Drawing.Brush = Nothing, Optional ByVal Clip As System.Drawing.Region = Nothing) As Integer
        ' The row header's m_FieldIndex indexes m_RowNodes, and that node's DataLink is the data
        ' row used to look up picture and unit.
        Dim DL As Integer = m_RowNodes.Item(RowHeader.m_FieldIndex).DataLink
        Dim Picture As System.Drawing.Bitmap = Me.GetPrefixPicture(ColHeader, DL)
        Dim Unit As String = Me.GetPostfixText(ColHeader, DL)

        ' When a unit is present, a second renderer is built from the rules matching the row and
        ' the extra formats for the column's PostfixColumn, and it is passed with the unit to the
        ' draw call.
        If Picture IsNot Nothing AndAlso Unit <> "" Then
            Dim Rules As ArrayList = Me.GetMatchingRules(RowHeader.m_Node, "")
            Dim AdditionalFormats() As DataRowFormat = Me.GetAdditionalFormats(RowHeader.m_Node, ColHeader.PostfixColumn, Rules, ColHeader)
            Dim RN2 As Formatting.FormatRenderer = m_Formatting.GetCellRenderer(ColHeader.m_Node, RowHeader.m_Node, AdditionalFormats)
            RN.Draw(Draw, Rect, Picture, Trim(Text), Unit, RN2, ColHeader.m_Alignment, LeftOffset, 0, RowSelectionBrush, ColSelectionBrush, PosHori, PosVert, Clip, 0)

            ' With a unit the advance is measured on the trimmed text plus unit; in the
            ' picture-only and plain cases the untrimmed text is measured.
            LeftOffset += Picture.Width + 5 + CInt(Draw.GetTextWidth(Trim(Text) + Unit))
        ElseIf Picture IsNot Nothing Then
            RN.Draw(Draw, Rect, Picture, Text, ColHeader.m_Alignment, LeftOffset, 0, RowSelectionBrush, ColSelectionBrush, PosHori, PosVert, Clip, 0)

            LeftOffset += Picture.Width + 5 + CInt(Draw.GetTextWidth(Text))
        ElseIf Unit <> "" Then
            Dim Rules As ArrayList = Me.GetMatchingRules(RowHeader.m_Node, "")
            Dim AdditionalFormats() As DataRowFormat = Me.GetAdditionalFormats(RowHeader.m_Node, ColHeader.PostfixColumn, Rules, ColHeader)
            Dim RN2 As Formatting.FormatRenderer = m_Formatting.GetCellRenderer(ColHeader.m_Node, RowHeader.m_Node, AdditionalFormats)

            RN.Draw(Draw, Rect, Trim(Text), Unit, RN2, ColHeader.m_Alignment, LeftOffset, 0, RowSelectionBrush, ColSelectionBrush, PosHori, PosVert, Clip, 0)

            LeftOffset += CInt(Draw.GetTextWidth(Trim(Text) + Unit))
        Else
            ' Only this plain-text case passes -1 as the last argument; the other three cases pass
            ' 0.
            RN.Draw(Draw, Rect, Trim(Text), ColHeader.m_Alignment, LeftOffset, 0, RowSelectionBrush, ColSelectionBrush, PosHori, PosVert, Clip, -1)

            LeftOffset += CInt(Draw.GetTextWidth(Text))
        End If

        Return LeftOffset
    End Function



    ''' <summary>
    ''' Fills the cell background, then builds tags from the row's and column's list IDs, lays them
    ''' out in the cell and draws them.
    ''' </summary>
    Private Sub DrawTags(
        ByVal Draw As Forms.Drawing,
        ByVal RN As Formatting.FormatRenderer,
        ByVal ColHeader As Grid.TGHeaders.TGHeader,
        ByVal RowHeader As Grid.TGHeaders.TGHeader,
        ByVal Rect As System.Drawing.Rectangle,
        ByVal PosHori As Formatting.BorderFormat.BorderDrawPos,
        ByVal PosVert As Formatting.BorderFormat.BorderDrawPos,
        Optional ByVal RowSelectionBrush As System.Drawing.Brush = Nothing,
        Optional ByVal Clip As System.Drawing.Region = Nothing)

        ' The background is drawn even when no tags come back.
        RN.DrawEmpty(Draw, Rect, RowSelectionBrush, PosHori, PosVert)

        Dim TagList() As Tag = Tags.CreateTags(m_Table, Me.GetListIDs(ColHeader, RowHeader), ColHeader.m_TranslateFormat)
        If TagList.Length > 0 Then
            ' Font and font brush are swapped for the renderer's and put back in Finally, which
            ' also runs after the early Return.
            Dim OldFont As Font = Draw.Font
            Dim OldFontBrush As System.Drawing.Brush = Draw.FontBrush
            Try
                Draw.Font = RN.Font
                Draw.FontBrush = RN.FontBrush
                Draw.SetClip(Clip)
                ' Tags are laid out in a box 1 pixel right of the cell's left edge and 5 pixels
                ' narrower than the cell.
                Rect.Width -= 5
                Rect.X += 1
                Tags.CalculateTags(
                    Draw,
                    Rect,
                    TagList,
                    ColHeader.m_Alignment = TextAlignment.Left)
                Tags.Draw(Draw, TagList)
                ' The check at 319 ensures the list has at least one tag here. Only the last tag
                ' is compared against Tags.TagMinWidth.
                If TagList(TagList.GetUpperBound(0)).Rect.Width < Tags.TagMinWidth Then
                    Draw.Brush = System.Drawing.Brushes.Red
                    If ColHeader.m_Alignment = TextAlignment.Left Then
                        ' Left alignment marks the right side. After the narrowing above, Right -
                        ' 2 is the cell's original right edge minus 6, so the 6-pixel triangle
                        ' ends exactly at that edge.
                        Dim RightMark As Rectangle = New Rectangle(Rect.Right - 2, Rect.Top, 6, 6)
                        Draw.FillTriangle(RightMark, Forms.DrawDirection.Right)
                        Return
                    End If
                    ' Other alignments mark the left side. Left - 1 is the cell's original left
                    ' edge.
                    Dim LeftMark As Rectangle = New Rectangle(Rect.Left - 1, Rect.Top, 6, 6)
                    Draw.FillTriangle(LeftMark, Forms.DrawDirection.Left)
                End If
            Finally
                Draw.Font = OldFont
                Draw.FontBrush = OldFontBrush
                Draw.ResetClip()
            End Try
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Timer counts seconds, so the difference times 1000 is in milliseconds and is compared with
    ''' the system double-click time. Example: 0.3 s gives 300 ms, below 500 ms, so OnDoubleClick
    ''' fires. The point is moved from edit-control to grid coordinates by adding sender.Position.
    ''' </summary>
    Friend Sub EditControlMouseDown(ByVal sender As InputControl, ByVal x As Integer, ByVal y As Integer)
        If (Microsoft.VisualBasic.DateAndTime.Timer - m_EditClickTime) * 1000 < SystemInformation.DoubleClickTime Then
            OnDoubleClick(x + sender.Position.X, y + sender.Position.Y)
        End If
    End Sub

#Region "Literal"

#End Region
    ''' <summary>
    ''' A pending edit is stopped with True before edit mode starts; the display is redrawn only
    ''' when m_LastCanReceiveFocus is False.
    ''' </summary>
    Protected Overrides Sub OnEnterEditmode()
        StopEdit(True)
        If Not m_LastCanReceiveFocus Then InvalidateDisplay()
    End Sub
    ''' <summary>
    ''' The edited item and the available fields table are dropped when edit mode ends; the redraw
    ''' follows the same m_LastCanReceiveFocus check as on entering.
    ''' </summary>
    Protected Overrides Sub OnLeaveEditmode()
        m_EditItem = Nothing
        m_AvailableFieldsTable = Nothing
        If Not m_LastCanReceiveFocus Then InvalidateDisplay()
    End Sub
#End Region
End Class

End Namespace
