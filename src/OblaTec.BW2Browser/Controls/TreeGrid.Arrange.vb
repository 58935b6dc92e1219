' Lays out the TreeGrid by stacking bands from the top: filters, toolbars, upper border, pool,
' group-column headers, column headers, and then the data area. It also places the headers inside
' each band. OnResize drives the whole pass in a fixed order: pool flow, region rectangles, row
' indentions, scrollbars, group headers, columns, rows and filter controls. MoveChildControls then
' copies the stored rectangles onto the child controls. The column and row passes rebuild the
' visible-header lists from the scroll positions, so only headers that reach the screen get
' rectangles. OLAP style adds a left tree column with measure and column-group areas above it; the
' other styles use the full width.
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Controls.Grid
Imports OblaTec.BugTrap.Settings
Imports OblaTec.BW2Browser.Controls.Grid.TGHeaders
Imports OblaTec.BW2Browser.Controls.Grid.Filters
Imports OblaTec.BW2Browser.Controls.Grid.TGNodes
Imports OblaTec.BW2Browser.Controls.Grid.Events
Imports OblaTec.BW2Global
Imports OblaTec.BW2Global.Data
Imports OblaTec.BW2Global.Infos


Namespace Controls

    '''-----------------------------------------------------------------------------
    ''' <summary>
    ''' Questa classe implementa le griglie in tutte loro forme
    ''' </summary>
    '''-----------------------------------------------------------------------------
    Partial Public Class TreeGrid
        Inherits Forms.Control
        Implements Forms.IScrollable, IFilterable, Infos.IUpdatableGridInfo

#Region " Arrange methods "

        ''' <summary>
        ''' Adds up the same vertical bands that Arrange stacks, plus one m_RowHeight per InnerTable
        ''' row and the lower border. The result is the height that would show every row without
        ''' scrolling. Example, non-OLAP with filters and toolbars off, upper border 2, RowGC 30,
        ''' headers of row height 20, 10 rows and lower border 2: 2+30+20+200+2 = 254.
        ''' </summary>
        Public Function GetCalculatedHeight() As Integer
            Dim size As Integer = 0

            If m_ShowFilters Then size += m_FiltersHeight

            ' The toolbar heights are read from the rectangles left by the last Arrange call. A
            ' toolbar that was hidden in that call has an empty rectangle and adds 0.
            If m_TB_ShowStandard Then size += m_TB_Standard_Rect.Height
            If FilterToolbarVisible Then size += m_TB_FilterBar_Rect.Height

            size += m_UpperBorder

            If m_ShowPool Then size += m_PoolHeight

            If m_Style <> StyleTypes.OLAP Then
                If m_ShowRowGC Then
                    size += m_RowGCHeightNormal
                End If

                If (ShowNormalGridContent() AndAlso m_ShowHeaders) Then
                    size += m_RowHeight
                End If
            Else 'OLAP
                size += m_OLAPGCHeight

                ' The OLAP row group headers are stacked vertically, and at least one slot is
                ' reserved even with no headers. Example: three headers of 18 give 54, and none
                ' give 18.
                Dim rowGCHeight As Integer = m_RowGCHeightOLAP * Math.Max(1, m_RowGCHeaders.Count)
                Dim maxHeight As Integer = rowGCHeight

                If (ShowNormalGridContent()) Then
                    Dim maxKnownWidth As Integer = m_RowHeight
                    ' Looks for the deepest visible level under the first column node.
                    ' m_ColIndentions holds cumulative offsets per level, so its entry at that
                    ' level is the header depth. Levels 0 and 1, and levels beyond the array, keep
                    ' the single-row default.
                    Dim lastLevel As Integer = FindLastVisibleLevelInner(m_ColNodes(0), 0)
                    If (lastLevel > 1) AndAlso (lastLevel <= m_ColIndentions.GetUpperBound(0)) Then
                        maxKnownWidth = m_ColIndentions(lastLevel)
                    End If
                    maxHeight = Math.Max(maxKnownWidth, rowGCHeight)
                End If

                size += maxHeight
            End If

            ' Assigning to the function name sets the return value.
            GetCalculatedHeight = size + (m_RowHeight * InnerTable.RowCount) + m_LowerBorder
        End Function

#Region " Arrange "

        ''' <summary>
        ''' While events are inhibited or the layout is not yet initialised, only the region
        ''' rectangles are recomputed. Otherwise the order matters. ArrangePool must precede
        ''' Arrange, which reads m_PoolHeight. Arrange must precede the scrollbar and header passes,
        ''' which read m_DataRect. CalcScrollBars must come before anything that tests m_ScrollH or
        ''' m_ScrollV visibility or value. MoveChildControls comes last and applies the results.
        ''' </summary>
        Protected Overrides Sub OnResize(ByRef Position As Point, ByRef Size As Size)
            If InhibitRaiseEvents OrElse (Not m_LayoutInitialised) Then
                Arrange()
            Else
                ArrangePool()
                Arrange()

                ' Chart mode skips the row indentions, so m_RowIndentions keeps whatever the
                ' previous arrange produced.
                If Not IsInChartMode() Then SetRowIndentions()
                CalcScrollBars()
                ArrangeScrollBars()
                ArrangeRowGC()

                If m_Style = StyleTypes.OLAP Then
                    ArrangeColGC()
                    ArrangeMeasures()
                End If

                ' Columns and rows are arranged only when grid content is shown; otherwise the
                ' visible-header lists keep their previous contents.
                If ShowNormalGridContent() Then
                    ArrangeColumns()
                    ArrangeRows()
                End If
                ArrangeFilterControls()

                MoveChildControls()
            End If
        End Sub

        ''' <summary>
        ''' A move does not change any computed rectangle, because they are all measured from the
        ''' control's own origin. Only the child controls are re-applied.
        ''' </summary>
        Protected Overrides Sub OnMove(ByRef Position As Point, ByRef Size As Size)
            If Not InhibitRaiseEvents Then
                MoveChildControls()
            End If
        End Sub


        ''' <summary>
        ''' Pushes the rectangles computed by the arrange methods onto the toolbars, scrollbars,
        ''' filter controls and the chart or external control. It also raises m_updated.
        ''' </summary>
        Private Sub MoveChildControls()
            m_updated = True

            m_TB_Standard.Rect = m_TB_Standard_Rect
            m_TB_FilterBar.Rect = m_TB_FilterBar_Rect

            m_ScrollV.Rect = m_ScrollVRect
            m_ScrollH.Rect = m_ScrollHRect

            For Each fc As Grid.Filters.FilterControl In m_FilterControls
                ' Width is an indexed property here, given the control width both as its argument
                ' and as its value.
                fc.Width(Size.Width) = Size.Width
                ' The X position is kept; Y comes from the filter's own m_Top offset plus the
                ' filters' upper border.
                fc.Control.Position = New Point(fc.Control.Position.X, fc.m_Top + m_FiltersUpperBorder)
            Next

            ' The chart and the external control share m_DataRect, and only one of them is given
            ' it, with chart mode taking precedence.
            If (IsInChartMode()) Then
                m_Chart.Rect = m_DataRect
            Else
                If (IsExternalControlVisible()) Then
                    m_ExternalSelectedControl.Rect = m_DataRect
                End If
            End If
        End Sub

        ''' <summary>
        ''' Only empties the m_TranslatedPics cache, so InitPictures starts every row arrangement
        ''' with no cached images.
        ''' </summary>
        Private Sub DisposePictures()
            m_TranslatedPics.Clear()
        End Sub

        ''' <summary>
        ''' Returns the indexes of column headers whose display values name images. These are
        ''' Translate columns, and TrueFalse columns with a non-empty translation prefix. The array
        ''' is allocated at full size and trimmed at the end. Example: five headers matching at 1
        ''' and 3 give {1, 3}.
        ''' </summary>
        Private Function InitPictures() As Integer()
            DisposePictures()
            Dim Count As Integer = 0
            Dim Out(m_ColumnHeaders.Count - 1) As Integer

            For I As Integer = 0 To m_ColumnHeaders.Count - 1
                With m_ColumnHeaders(I)
                    If .m_PictureBehaviour = PictureBehaviour.Translate OrElse (.m_PictureBehaviour = PictureBehaviour.TrueFalse AndAlso .m_TranslationPrefix <> "") Then
                        Out(Count) = I
                        Count += 1
                    End If
                End With
            Next

            ' With no match, Count is 0, so ReDim Preserve Out(-1) yields an empty array, which
            ' SetPictures skips.
            ReDim Preserve Out(Count - 1)

            Return Out
        End Function

        ''' <summary>
        ''' For one row node, reads the display value of each picture column and caches the image of
        ''' that name from m_Portal.Images under the value as key. Each distinct value is loaded
        ''' once. Values that fail to read become "", and "" is never looked up. A lookup that fails
        ''' or returns Nothing leaves no entry, so a later call tries that value again.
        ''' </summary>
        Private Sub SetPictures(ByVal Pictures() As Integer, ByVal Node As TGNodes.Node)
            Dim Value As String

            If Not Pictures Is Nothing AndAlso Pictures.Length > 0 Then
                For I As Integer = 0 To Pictures.GetUpperBound(0)
                    Dim Row As Integer = CType(Node.DataLink, Integer)
                    ' Nodes whose DataLink is outside the table's row range are skipped, so
                    ' GetDisplayValue only sees valid row indexes.
                    If Row >= 0 AndAlso Row < m_Table.RowCount Then
                        Try
                            Value = m_Table.GetDisplayValue(Node.DataLink, m_ColumnHeaders(Pictures(I)).m_FieldIndex)
                        Catch
                            Value = ""
                        End Try
                        If Value <> "" AndAlso Not m_TranslatedPics.ContainsKey(Value) Then
                            Dim Pic As Bitmap = Nothing

                            Try
                                Pic = m_Portal.Images.GetImage(Value)
                            Catch
                                'non faccio niente perchè basta non inserire la pic
                            End Try

                            If Not Pic Is Nothing Then m_TranslatedPics.Add(Value, Pic)
                        End If
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Sizes m_RowIndentions to two more entries than the deepest row level (hierarchical) or
        ''' the row group count (other styles). ReDim without Preserve zeroes the array, so with
        ''' m_IndentRows off every indentation is 0. With it on, each level steps by m_RowHeight: 0,
        ''' 20, 40 and so on for a row height of 20.
        ''' </summary>
        Private Sub SetRowIndentions()
            If m_Style = StyleTypes.Hierarchical Then
                ReDim m_RowIndentions(m_RowNodes.MaxLevel + 1)
            Else
                ReDim m_RowIndentions(m_RowGCHeaders.Count + 1)
            End If

            If m_IndentRows Then
                Dim size As Integer = m_RowHeight
                m_RowIndentions(0) = 0

                For I As Integer = 1 To m_RowIndentions.GetUpperBound(0)
                    m_RowIndentions(I) = m_RowIndentions(I - 1) + size
                Next
            End If
        End Sub

        Private Sub SetColumnsCellType()
            If m_Style <> StyleTypes.Hierarchical Then Return

            Dim PrevEmpty As Boolean

            For I As Integer = 1 To m_VisibleColumnsHeaders.Count - 1

                ' Reset on each step so PrevEmpty describes only the current column I.
                PrevEmpty = False
                With m_VisibleColumnsHeaders(I)
                    If .m_CalculateEmpty Then
                        .m_CellType = TGHeader.CellType.LeaveEmpty
                        PrevEmpty = True
                    Else
                        .m_CellType = TGHeader.CellType.Normal
                    End If
                End With

                With m_VisibleColumnsHeaders(I - 1)
                    If .m_CalculateEmpty Then
                        .m_CellType = TGHeader.CellType.LeaveEmpty
                    ElseIf PrevEmpty Then
                        If .m_DataType = DataTypeEnum.tDecimal OrElse .Translation <> "" Then
                            .m_CellType = TGHeader.CellType.OverCells
                        Else
                            .m_CellType = TGHeader.CellType.Normal
                        End If
                    Else
                        .m_CellType = TGHeader.CellType.Normal
                    End If
                End With
            Next
        End Sub

        ''' <summary>
        ''' Computes every region rectangle top-down, accumulating the running Y in topdata. All
        ''' rectangles are first reset to Empty, so a band not shown this time has zero size for
        ''' GetCalculatedHeight and MoveChildControls. minDataWidth is the control width minus the
        ''' left and right borders.
        ''' </summary>
        Private Sub Arrange()
            Dim minDataWidth As Integer = Me.Size.Width - m_LeftBorder - m_RightBorder

            m_PoolRect = Rectangle.Empty
            m_HeadersRect = Rectangle.Empty
            m_RowGCRect = Rectangle.Empty
            m_ColGCRect = Rectangle.Empty
            m_MeasuresGCRect = Rectangle.Empty
            m_FiltersRect = Rectangle.Empty

            '15/01/2008 x preparazione per Stato - Treegrid
            m_TB_Standard_Rect = Rectangle.Empty
            m_TB_FilterBar_Rect = Rectangle.Empty

            '*** Per la modalità Normale e DataValidation sarà fissa la larghezza
            m_TreeColRect = Rectangle.Empty
            m_TreeColWidth = 0

            ' Header heights read m_ColIndentions(1), so outside chart mode the array needs at
            ' least indexes 0 and 1. The default is one header row of m_RowHeight.
            If Not Me.IsInChartMode AndAlso m_ColIndentions.GetUpperBound(0) < 1 Then
                ReDim m_ColIndentions(1)

                m_ColIndentions(0) = 0
                m_ColIndentions(1) = m_RowHeight
            End If
            ' In OLAP style the tree column width comes from m_OLAPRowGCWidth, raised to
            ' m_MinTreeColWidth if smaller. It is then passed on to the row headers.
            If m_Style = StyleTypes.OLAP Then
                'x OLAP la larghezza della treecol viene settata dalla infoRowGCWidth
                m_TreeColWidth = m_OLAPRowGCWidth

                If m_TreeColWidth < m_MinTreeColWidth Then
                    m_TreeColWidth = m_MinTreeColWidth
                End If

                UpdateOLAPRowsHeadersWidth(m_TreeColWidth)
            End If

            Dim topdata As Int32 = 0

            'FILTRI
            If m_ShowFilters Then
                m_FiltersRect = New Rectangle(0, topdata, Me.Size.Width, m_FiltersHeight)
                topdata += m_FiltersHeight
            End If

            If (m_TB_ShowStandard) Then
                ' Toolbar heights are asked for at the current control width, and topdata advances
                ' by whatever comes back.
                m_TB_Standard_Rect = New Rectangle(0, topdata, Me.Size.Width, m_TB_Standard.CalculateHeight(Me.Size.Width))
                topdata += m_TB_Standard_Rect.Height
            End If

            If (FilterToolbarVisible) Then
                m_TB_FilterBar_Rect = New Rectangle(0, topdata, Me.Size.Width, m_TB_FilterBar.CalculateHeight(Me.Size.Width))
                topdata += m_TB_FilterBar_Rect.Height
            End If

            topdata += m_UpperBorder

            If m_ShowPool Then
                ' Uses the m_PoolHeight left by ArrangePool, which is why OnResize calls
                ' ArrangePool first.
                m_PoolRect = New Rectangle(m_LeftBorder, topdata, minDataWidth, m_PoolHeight)
                topdata += m_PoolHeight
            End If
            Dim tempTreeColWidth As Integer = 0

            '*** Headers della RowGC
            If m_Style <> StyleTypes.OLAP Then
                If m_ShowRowGC Then
                    m_RowGCRect = New Rectangle(m_LeftBorder,
                                                    topdata,
                                                    minDataWidth,
                                                    m_RowGCHeightNormal)
                    topdata += m_RowGCHeightNormal
                End If

                ' The headers rectangle is set whenever grid content is shown, but topdata
                ' advances only when headers are visible. With headers hidden, the data area
                ' starts at the same Y as the headers rectangle.
                If Me.ShowNormalGridContent() Then
                    m_HeadersRect = New Rectangle(m_LeftBorder,
                                                        topdata,
                                                        minDataWidth,
                                                        m_ColIndentions(1))
                    If m_ShowHeaders Then
                        topdata += m_ColIndentions(1)
                    End If
                End If
            Else
                ' OLAP splits the band: the measures area sits above the tree column, and the
                ' column group area fills the rest of the width. Both are m_OLAPGCHeight tall.
                m_MeasuresGCRect = New Rectangle(m_LeftBorder,
                                                    topdata,
                                                    m_TreeColWidth,
                                                    m_OLAPGCHeight)

                m_ColGCRect = New Rectangle(m_LeftBorder + m_TreeColWidth,
                                        topdata,
                                        minDataWidth - m_TreeColWidth,
                                        m_OLAPGCHeight)

                topdata += m_OLAPGCHeight

                ' This is the same depth rule as in GetCalculatedHeight, except that the default
                ' here is m_ColIndentions(1).
                Dim rowGCHeight As Integer = m_RowGCHeightOLAP * Math.Max(1, m_RowGCHeaders.Count)
                Dim maxHeight As Integer = rowGCHeight

                If (ShowNormalGridContent()) Then
                    Dim maxKnownHeight As Integer = m_ColIndentions(1)
                    Dim lastLevel As Integer = FindLastVisibleLevelInner(m_ColNodes(0), 0)
                    If (lastLevel > 1) AndAlso (lastLevel <= m_ColIndentions.GetUpperBound(0)) Then
                        maxKnownHeight = m_ColIndentions(lastLevel)
                    End If
                    maxHeight = Math.Max(maxKnownHeight, rowGCHeight)

                    m_HeadersRect = New Rectangle(m_LeftBorder + m_TreeColWidth,
                                                        topdata,
                                                        minDataWidth - m_TreeColWidth,
                                                        maxHeight)
                End If

                ' The row group area takes the left block at the same height as the column
                ' headers, so the two bands end at the same Y.
                m_RowGCRect = New Rectangle(m_LeftBorder,
                                                topdata,
                                                m_TreeColWidth,
                                                maxHeight)

                topdata += maxHeight
                'ho solo TREECOL sotto le colonne Gc
                m_TreeColRect = New Rectangle(m_LeftBorder,
                                                   topdata,
                                                   m_TreeColWidth,
                                                   Me.Size.Height - m_LowerBorder - topdata)
                tempTreeColWidth = m_TreeColWidth '*** Non metto nulla, così le testate partono subito dopo il limite destro delle colonne
            End If

            ' m_ColGCRect is only set in OLAP style. In other styles it is Empty, its Bottom is 0,
            ' and the chart area starts at the top of the control.
            If (Me.IsInChartMode) Then 'display mode <> dtGrid
                m_DataRect = New Rectangle(m_LeftBorder + tempTreeColWidth,
                                               m_ColGCRect.Bottom,
                                               minDataWidth - tempTreeColWidth,
                                               Me.Size.Height - m_LowerBorder - m_ColGCRect.Bottom)

            Else
                If (Me.IsExternalControlVisible) Then
                    ' The external control starts topdata minus the upper border down, and runs to
                    ' the full width and bottom of the control with no side or lower borders.
                    ' Example: topdata 60 with upper border 4 starts it at 56.
                    Dim hBottomPool As Integer = topdata - m_UpperBorder

                    m_DataRect = New Rectangle(tempTreeColWidth,
                                                    hBottomPool,
                                                    Me.Size.Width - tempTreeColWidth,
                                                    Me.Size.Height - hBottomPool)

                Else
                    ' tempTreeColWidth is 0 outside OLAP, so the data area then spans the full
                    ' inner width.
                    m_DataRect = New Rectangle(m_LeftBorder + tempTreeColWidth,
                                                topdata,
                                                minDataWidth - tempTreeColWidth,
                                                Me.Size.Height - m_LowerBorder - topdata)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Each filter control is resized to the control width first, then positioned using the
        ''' same width and the filters' left border.
        ''' </summary>
        Private Sub ArrangeFilterControls()
            If m_FilterControls.Count > 0 Then
                For Each fc As Grid.Filters.FilterControl In m_FilterControls
                    fc.ResizeSize(Me.Size.Width)
                    fc.ResizePosition(Me.Size.Width, m_FiltersLeftBorder)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Places the vertical bar on the right edge and the horizontal bar on the bottom edge of
        ''' the data area. Each bar is shortened by the other's thickness only when the other is
        ''' visible, so they do not overlap in the corner. Example: data 400×300 with 17-pixel bars
        ''' puts the vertical bar at x=383 with height 283, and the horizontal bar at y=283 with
        ''' width 383.
        ''' </summary>
        Private Sub ArrangeScrollBars()
            Dim height As Integer = m_DataRect.Height

            If m_ScrollH.Visible Then height -= m_ScrollH.Size.Height
            m_ScrollVRect = New Rectangle(m_DataRect.Right - m_ScrollV.Size.Width,
                                                        m_DataRect.Top,
                                                        m_ScrollV.Size.Width,
                                                        height)

            Dim width As Integer = m_DataRect.Width
            If m_ScrollV.Visible Then width -= m_ScrollV.Size.Width
            m_ScrollHRect = New Rectangle(m_DataRect.Left,
                                                        m_DataRect.Bottom - m_ScrollH.Size.Height,
                                                        width,
                                                        m_ScrollH.Size.Height)
        End Sub

        ''' <summary>
        ''' Flows the pool headers left to right, wrapping to a new line when the next header plus
        ''' spacing would pass the inner width. It then derives m_PoolHeight. CType(True, Integer)
        ''' is -1 in VB, so Math.Abs turns each flag into a 1 or 0 multiplier. The toolbar heights
        ''' here come from the toolbars' current Size, not from the rectangles Arrange computes.
        ''' </summary>
        Private Sub ArrangePool()
            Dim posX As Integer = m_PoolDistance + m_LeftBorder
            Dim posY As Integer = m_PoolDistance
            posY += Math.Abs(CType(m_ShowFilters, Integer)) * m_FiltersHeight
            posY += Math.Abs(CType(m_TB_ShowStandard, Integer)) * m_TB_Standard.Size.Height
            posY += Math.Abs(CType(FilterToolbarVisible, Integer)) * m_TB_FilterBar.Size.Height
            Dim SupposedY As Integer = posY
            Dim width As Integer = Size.Width - m_LeftBorder - m_RightBorder
            Dim w As Integer

            For I As Integer = 0 To m_PoolHeaders.Count - 1
                w = m_PoolHeaders(I).GetWidth

                ' Example: spacing 4, left border 2, inner width 200, three headers of 80. X goes
                ' 6, then 90. The third header gives 174+80+4 = 258 > 200, so it wraps to X 6 on
                ' the next line.
                If posX + w + m_PoolDistance > width Then
                    posX = m_PoolDistance + m_LeftBorder
                    posY += m_PoolDistance + m_PoolHeaderHeight
                End If

                m_PoolHeaders(I).m_Rect = New Rectangle(
                                                posX,
                                                posY,
                                                w,
                                                m_PoolHeaderHeight
                )

                posX += w + m_PoolDistance
            Next

            ' The height covers every wrapped line plus spacing above and below. Example: two
            ' lines of header height 20 with spacing 4 give 24+8+20 = 52.
            m_PoolHeight = posY - SupposedY + (2 * m_PoolDistance) + m_PoolHeaderHeight

            If m_PoolHeight < m_PoolHeaderHeight + (2 * m_PoolDistance) Then
                m_PoolHeight = m_PoolHeaderHeight + (2 * m_PoolDistance)
            End If
        End Sub

        ''' <summary>
        ''' In OLAP the row group headers are stacked down the left block at the default header
        ''' height. In other styles they sit in one row, centred vertically, and the same offset is
        ''' used as the left margin. CType rounds halves to even: a band of 33 and a header of 20
        ''' give 6.5, which becomes 6.
        ''' </summary>
        Private Sub ArrangeRowGC()
            Dim HeaderHeight As Integer = TGHeader.m_DefaultHeight

            If m_Style = StyleTypes.OLAP Then
                ArrangeVertical(m_RowGCHeaders, m_RowGCRect, HeaderHeight)
            Else 'Normale - DataValidation - Storico
                Dim UpperOffset As Integer = CType((m_RowGCHeightNormal / 2.0) - (HeaderHeight / 2.0), Integer)
                ArrangeHorizontal(m_RowGCHeaders, m_RowGCRect, HeaderHeight, UpperOffset, UpperOffset)
            End If
        End Sub

        Private Sub ArrangeColGC()
            ArrangeHorizontal(m_ColGCHeaders, m_ColGCRect)
        End Sub

        Private Sub ArrangeMeasures()
            ArrangeHorizontal(m_MeasuresHeaders, m_MeasuresGCRect)
        End Sub

        ''' <summary>
        ''' Places headers side by side from the rectangle's left plus LeftOffset, each at its own
        ''' GetWidth. A negative HeaderHeight means the full rectangle height. Headers are not
        ''' clipped to the rectangle's width.
        ''' </summary>
        Private Sub ArrangeHorizontal(ByVal h As TGHeaders, ByVal Rect As Rectangle, Optional ByVal HeaderHeight As Integer = -1, Optional ByVal UpperOffset As Integer = 0, Optional ByVal LeftOffset As Integer = 0)
            If HeaderHeight < 0 Then HeaderHeight = Rect.Height
            Dim PosX As Integer = Rect.Left + LeftOffset
            Dim PosY As Integer = Rect.Top + UpperOffset
            Dim w As Integer

            For I As Integer = 0 To h.Count - 1
                w = h(I).GetWidth
                h(I).m_Rect = New Rectangle(
                                        PosX,
                                        PosY,
                                        w,
                                        HeaderHeight)
                PosX += w
            Next
        End Sub

        ''' <summary>
        ''' Stacks headers top to bottom, each HeaderHeight tall and at its own width.
        ''' </summary>
        Private Sub ArrangeVertical(ByVal h As TGHeaders, ByVal Rect As Rectangle, Optional ByVal HeaderHeight As Integer = -1, Optional ByVal UpperOffset As Integer = 0, Optional ByVal LeftOffset As Integer = 0)
            If HeaderHeight < 0 Then HeaderHeight = Rect.Height
            Dim PosY As Integer = Rect.Top + UpperOffset
            Dim PosX As Integer = Rect.Left + LeftOffset

            For I As Integer = 0 To h.Count - 1
                h(I).m_Rect = New Rectangle(PosX, PosY, h(I).GetWidth, HeaderHeight)
                PosY += HeaderHeight
            Next
        End Sub

        ''' <summary>
        ''' With exactly one visible column, the default formatting drops the 3D header border and
        ''' the cell left border. Otherwise m_Formatting is cleared on every arrange.
        ''' </summary>
        Private Sub ArrangeColumns()
            If m_Style = StyleTypes.OLAP Then
                ArrangeColumnsOLAP()
            Else
                ArrangeColumnsNormal()
            End If

            'Run time - one column only - remove border
            If m_VisibleColumnsHeaders.Count = 1 Then
                m_Formatting.DefaultFormat.Header.Border.Draw3D = False
                m_Formatting.DefaultFormat.Cell.Border.LeftBorderSize = 0
            Else
                m_Formatting.Clear()
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds m_VisibleColumnsHeaders for non-OLAP styles. Without autosize, the fixed
        ''' columns are laid out first from the left, and the scrolling columns follow, shifted by
        ''' the horizontal scroll value. With autosize, every column uses GetWidthRelative in a
        ''' single pass. Adding stops once a column passes the data area's right edge.
        ''' </summary>
        Private Sub ArrangeColumnsNormal()
            Dim PosX As Integer
            Dim GridHeaderWidth As Integer
            Dim ColumnsToCalc As Integer
            Dim SizingColumn As Integer
            Dim SizingDifference As Integer

            m_VisibleColumnsHeaders.Clear()
            PosX = m_HeadersRect.Left
            ' In Normal style the columns start after the indentation for the row group levels.
            If m_Style = StyleTypes.Normal Then PosX += GetRowIndention(m_RowGCHeaders.Count)

            'Are the columns to autosize
            Dim autoSize As Boolean = (AutosizeColumns AndAlso (m_Style <> StyleTypes.OLAP))

            ColumnsToCalc = Math.Min(m_FixColumns, m_ColumnHeaders.Count)
            If autoSize Then
                ColumnsToCalc = m_ColumnHeaders.Count
            End If

            SizingColumn = 0
            ' While a header edge is being dragged, that header's index drives GetDifference and
            ' GetWidthRelative; otherwise index 0 is used.
            If m_SizeHeader IsNot Nothing AndAlso m_Sizing Then
                'Column index is resized
                SizingColumn = m_SizeHeader.Index
            End If

            SizingDifference = 0
            If autoSize Then
                SizingDifference = m_ColumnHeaders.GetDifference(SizingColumn)
            End If

            ' Skips whole columns whose running width fits within the scroll value; the first
            ' column that does not fit starts partly hidden. Example: widths 100, 80, 120 and
            ' scroll 150 stop at column 1 after 100. PosX moves 50 left, so column 1 shows its
            ' last 30 pixels. When autosize is on but the bar is hidden, the later loop lays out
            ' every column with no right-edge cut-off.
            If autoSize AndAlso m_ScrollH.Visible Then
                Dim nullWidth As Integer = 0
                Dim nullColumn As Integer = 0
                Dim hh As Integer = m_ColumnHeaders(nullColumn).GetWidthRelative(SizingColumn, SizingDifference)
                While nullColumn < m_ColumnHeaders.Count - 1 AndAlso nullWidth + hh <= m_ScrollH.Value
                    nullWidth += hh
                    nullColumn += 1
                    hh = m_ColumnHeaders(nullColumn).GetWidthRelative(SizingColumn, SizingDifference)
                End While

                PosX -= (m_ScrollH.Value - nullWidth)

                ' If the shifted start is still right of the data area's left edge, the previous
                ' column also shows and is placed ending at PosX. This applies only when there are
                ' no fixed columns.
                If PosX > m_DataRect.Left AndAlso m_FixColumns = 0 AndAlso nullColumn > 0 Then
                    With m_ColumnHeaders(nullColumn - 1)
                        hh = .GetWidthRelative(SizingColumn, SizingDifference)
                        .m_Rect = New Rectangle(PosX - hh, m_HeadersRect.Top, hh, m_ColIndentions(1))
                        m_VisibleColumnsHeaders.Add(m_ColumnHeaders(nullColumn - 1))
                    End With
                End If

                For I As Integer = nullColumn To m_ColumnHeaders.Count - 1
                    With m_ColumnHeaders(I)
                        hh = .GetWidthRelative(SizingColumn, SizingDifference)
                        .m_Rect = New Rectangle(PosX, m_HeadersRect.Top, hh, m_ColIndentions(1))
                        PosX += hh
                        m_VisibleColumnsHeaders.Add(m_ColumnHeaders(I))
                        If PosX > m_DataRect.Right Then
                            Exit For
                        End If
                    End With
                Next
            Else
                For I As Integer = 0 To ColumnsToCalc - 1
                    With m_ColumnHeaders(I)
                        GridHeaderWidth = 0
                        If autoSize Then 'columns are resized
                            GridHeaderWidth = .GetWidthRelative(SizingColumn, SizingDifference)
                        Else
                            GridHeaderWidth = .GetWidth
                        End If
                        .m_Rect = New Rectangle(PosX, m_HeadersRect.Top, GridHeaderWidth, m_ColIndentions(1))
                        m_VisibleColumnsHeaders.Add(m_ColumnHeaders(I))
                        PosX += GridHeaderWidth
                    End With
                Next
            End If
            ' Scrolling columns start at index m_FixColumns, and PosX continues from the end of
            ' the fixed ones. Example: two fixed columns of 50 put the first scrolling column at
            ' the left plus 100 before the scroll shift.
            If Not autoSize AndAlso m_ColumnHeaders.Count > m_FixColumns Then

                Dim NullX As Integer
                Dim NullWidth As Integer

                NullX = m_FixColumns
                NullWidth = 0
                Dim HH As Integer = m_ColumnHeaders(NullX).GetWidth
                While NullX < m_ColumnHeaders.Count - 1 AndAlso NullWidth + HH <= m_ScrollH.Value
                    NullWidth += HH
                    NullX += 1
                    HH = m_ColumnHeaders(NullX).GetWidth
                End While

                'Aggiusto la posizione della prima colonna
                PosX -= (m_ScrollH.Value - NullWidth)

                'Se sono qui ho individuato la colonna iniziale che esce parzialmente e NullX è la sua posizione
                'if Poxx è minore del limite sinistro allora non è una colonna visibile, bensì quella precedente
                If PosX > m_DataRect.Left AndAlso m_FixColumns = 0 AndAlso NullX > 0 Then
                    With m_ColumnHeaders(NullX - 1)
                        HH = .GetWidth
                        .m_Rect = New Rectangle(PosX - HH, m_HeadersRect.Top, HH, m_ColIndentions(1))
                        m_VisibleColumnsHeaders.Add(m_ColumnHeaders(NullX - 1))
                    End With
                End If

                'Ora al resto delle colonne
                'N.B. la colonna da cui parte è quella in fase di calcolo a sinistra 
                For I As Integer = NullX To m_ColumnHeaders.Count - 1
                    With m_ColumnHeaders(I)
                        HH = .GetWidth
                        .m_Rect = New Rectangle(PosX, m_HeadersRect.Top, HH, m_ColIndentions(1))
                        PosX += HH
                        m_VisibleColumnsHeaders.Add(m_ColumnHeaders(I))
                        If PosX > m_DataRect.Right Then
                            Exit For
                        End If
                    End With
                Next
            End If
            'specifica utile x rred width
            Dim LastPoX As Integer
            ' The right limit for the last column is the data area's right edge, minus the
            ' vertical bar width less one when that bar is visible.
            LastPoX = m_DataRect.Right
            If m_ScrollV.Visible Then
                LastPoX -= m_ScrollV.Size.Width - 1
            End If

            'TEST 23/12/2009 fix alberi:attivo per tutti gli stili 
            If autoSize AndAlso m_VisibleColumnsHeaders.Count > 0 Then
                With m_VisibleColumnsHeaders(m_VisibleColumnsHeaders.Count - 1)
                    If PosX < LastPoX Then
                        .m_Rect.Width = LastPoX - .m_Rect.Left
                    Else
                        If (LastPoX - .m_Rect.Left) < TGHeader.m_DefaultMinimumWidth Then
                            .m_Rect.Width = TGHeader.m_DefaultMinimumWidth
                        Else
                            .m_Rect.Width = LastPoX - .m_Rect.Left
                        End If
                    End If
                End With
            End If
            ' Both steps read the final visible list, so they run after every rectangle is set.
            AdjustCellHeader()
            SetColumnsCellType()
        End Sub

        ''' <summary>
        ''' Creates new headers from the column node tree. FindTop returns the node at the scroll
        ''' offset plus the pixels hidden to its left in Remainder. Nodes are then followed through
        ''' NextHierarchal until the right edge passes or -1 comes back. Each header spans from its
        ''' level's indentation to the next level's. Example: indentions 0, 20, 40 give a level-1
        ''' node the top plus 20 and a height of 20. Node 0 alone keeps the band top.
        ''' </summary>
        Private Sub ArrangeColumnsOLAP()
            Dim PosX As Integer
            Dim Node As TGNodes.Node

            m_VisibleColumnsHeaders.Clear()
            If m_ColNodes.Count = 0 Then Exit Sub

            Dim Remainder As Integer = 0
            Dim IndexEndLevel As Integer = m_ColNodes.FindTop(m_ScrollH.Value, Remainder, True)
            PosX = m_HeadersRect.Left - Remainder

            Dim i As Integer = IndexEndLevel
            While PosX <= m_HeadersRect.Right AndAlso i >= 0
                Node = m_ColNodes(i)

                ' Captions come straight from the node's SortKey and are marked as not to
                ' translate.
                Dim Header As New TGHeader(m_VisibleColumnsHeaders)

                Dim top As Integer = m_HeadersRect.Top
                Dim height As Integer = m_ColIndentions(Node.Level)
                Dim bottom As Integer = m_ColIndentions(Node.Level + 1) - height

                If i <> 0 Then
                    top += height
                End If

                Header.m_Rect = New Rectangle(PosX, top, Node.Size, bottom)
                Header.m_Node = Node
                Header.m_IsCaptionToTranslate = False
                Header.CaptionKey = CType(Node.SortKey, String)

                m_VisibleColumnsHeaders.Add(Header)

                PosX += Node.Size
                i = Node.NextHierarchal(True)
            End While
        End Sub

#Region "metodi di arrange rows "

        Private Sub ArrangeRows()
            If m_Style = StyleTypes.OLAP Then
                ArrangeRowsOLAP()
            Else
                ArrangeRowsNormal()
            End If
        End Sub

        ''' <summary>
        ''' Same walk as ArrangeColumnsOLAP but vertical, from the vertical scroll value and down to
        ''' the data area's bottom. Each header is indented within the tree column by its node
        ''' level, and m_FieldIndex stores the node's index.
        ''' </summary>
        Private Sub ArrangeRowsOLAP()
            Dim PosY As Integer
            Dim Node As TGNodes.Node

            m_VisibleRowsHeaders.Clear()
            If m_RowNodes.Count = 0 Then Exit Sub

            Dim Remainder As Integer
            Dim IndexEndLevel As Integer = m_RowNodes.FindTop(m_ScrollV.Value, Remainder, True)
            PosY = m_DataRect.Top - Remainder

            While PosY <= m_DataRect.Bottom AndAlso IndexEndLevel >= 0
                Node = m_RowNodes(IndexEndLevel)
                Dim Header As TGHeader = New TGHeader(m_VisibleRowsHeaders)
                'Revisione Rowcol remover sol 043
                Header.m_IsCaptionToTranslate = False
                Header.m_Node = Node
                Header.m_FieldIndex = IndexEndLevel

                'clausola 109 1/10/2013
                Dim PosX As Integer = GetRowIndention(Header.m_Node.Level)
                Header.m_Rect = New Rectangle(
                                    m_TreeColRect.Left + PosX,
                                    PosY,
                                    m_TreeColRect.Width - PosX,
                                    Node.Size
                )
                Header.CaptionKey = CType(Node.SortKey, String)
                m_VisibleRowsHeaders.Add(Header)

                PosY += Node.Size
                IndexEndLevel = Node.NextHierarchal(True)
            End While
        End Sub

        ''' <summary>
        ''' Needs more than one row node. For each visible node it caches picture images, builds a
        ''' header and rebinds the current cell row. After the loop the edit cell is adjusted.
        ''' </summary>
        Private Sub ArrangeRowsNormal()
            Dim PosY As Integer
            Dim Node As TGNodes.Node

            Dim Pictures() As Integer

            m_VisibleRowsHeaders.Clear()
            If m_RowNodes.Count <= 1 Then Exit Sub

            Pictures = InitPictures()

            Dim Remainder As Integer = 0
            Dim IndexEndLevel As Integer = m_RowNodes.FindTop(m_ScrollV.Value, Remainder, -1)
            PosY = m_DataRect.Top - Remainder

            While PosY <= m_DataRect.Bottom AndAlso IndexEndLevel >= 0
                Node = m_RowNodes(IndexEndLevel)
                SetPictures(Pictures, Node)

                Dim Header As New TGHeader(m_VisibleRowsHeaders)
                Header.m_Node = Node
                Header.m_FieldIndex = IndexEndLevel

                ' Reserves the vertical bar's width less one when that bar is visible, and 0
                ' otherwise.
                Dim vWidth As Integer = Math.Abs(CType(m_ScrollV.Visible, Integer)) * (m_ScrollV.Size.Width - 1)
                ' Normal style indents each row by the indentation of the level above its own;
                ' other styles use the full data width.
                If m_Style = StyleTypes.Normal Then
                    Dim PosX As Integer = GetRowIndention(Header.m_Node.Level - 1)
                    Header.m_Rect = New Rectangle(m_DataRect.Left + PosX, PosY, m_DataRect.Width - PosX - vWidth, Node.Size)
                Else
                    Header.m_Rect = New Rectangle(m_DataRect.Left, PosY, m_DataRect.Width - vWidth, Node.Size)
                End If
                m_VisibleRowsHeaders.Add(Header)
                ' Headers are recreated on every arrange, so the current cell row is re-pointed to
                ' the new header with the same data row.
                AdjustCellRow(Header, Node.DataLink)

                PosY += Node.Size
                IndexEndLevel = Node.NextHierarchal(True)
            End While
            AdjustEditCell()
        End Sub

        ''' <summary>
        ''' Re-points m_CellHeader to the visible header with the same FieldName; if several match,
        ''' the last one wins. With no match the old object is kept.
        ''' </summary>
        Private Sub AdjustCellHeader()
            If m_CellHeader IsNot Nothing Then
                For hIndex As Integer = 0 To m_VisibleColumnsHeaders.Count - 1
                    Dim h As TGHeader = m_VisibleColumnsHeaders(hIndex)
                    If m_CellHeader IsNot Nothing AndAlso m_CellHeader.FieldName = h.FieldName Then
                        m_CellHeader = h
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Matches on the node's DataLink against the row index passed in by ArrangeRowsNormal.
        ''' </summary>
        Private Sub AdjustCellRow(ByVal Row As TGHeader, ByVal RowIndex As Integer)
            If m_CellRow IsNot Nothing AndAlso m_CellRow.m_Node.DataLink = RowIndex Then
                m_CellRow = Row
            End If
        End Sub

#End Region

#End Region

#End Region
    End Class
End Namespace
