' Paints the whole tree grid on each refresh, in a fixed order where later calls paint over
' earlier ones: background, data cells chosen by style (OLAP, hierarchical or normal), filter
' band, pool, group-caption areas, OLAP row headers and measures, then focus and edit rectangles,
' the scrollbar corner and skin borders. Hierarchical data is drawn row by row: each visible row
' header gets its matching rules, a per-row routine picked by drawing style, and disposal of its
' temporary rules afterwards. Cells are rendered through FormatRenderer objects from m_Formatting,
' each disposed after use. The drawers share m_DataRect, the visible row and column header lists,
' m_RowNodes and the key-press fields. DrawDataRowHierarchical stores m_KeyPressedRowHeader during
' the data pass, and OnRefresh reads it later in the same pass to outline the key-navigated row.
Imports OblaTec.BW2Browser.Services
Imports OblaTec.BW2Browser.Constant
Imports OblaTec.BW2Browser.Skin
Imports OblaTec.BW2Browser.Forms.MenuEntries
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Controls.Grid
Imports OblaTec.BW2Browser.Controls.Grid.Formatting
Imports OblaTec.BW2Browser.CalculService
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Rules


Namespace Controls

    Partial Public Class TreeGrid
        Inherits Forms.Control
        Implements Forms.IScrollable
        Implements IFilterable
        Implements Infos.IUpdatableGridInfo

        'Tables

        'Nodes

        'Screen Elements


        'Formats

        'Brushes & Font

        'Pictures

        'Visibilty

        'Graphics Properties

        'Application Datas

        Protected Overrides Sub OnRefresh(ByVal Draw As Forms.Drawing)
            'Draw Background
            Try

                ' Nothing is painted until the data is flagged as updated, or while it is being
                ' refreshed, so a half-built node or header state is never drawn.
                If m_updated = False OrElse m_RefreshingData Then Exit Sub

                ' Header font and font brush become the defaults for every later draw call;
                ' DrawPool and DrawRowGC change the font brush for their placeholder text and set
                ' it back afterwards.
                Draw.Font = m_HeaderFont

                Draw.FontBrush = m_HeaderFontBrush

                ' Under full protection outside edit mode, all content is replaced by a single
                ' outline, so no data, headers or borders are painted.
                If Protection = RoleProtector.ProtectionLevel.FullProtection AndAlso Not Container.InEditmode Then
                    DrawLocked(Draw)
                Else
                    Draw.Brush = m_BackBrush
                    ' New Point is (0,0), so the whole control is cleared before anything else is
                    ' drawn.
                    Draw.FillRectangle(New Point, Me.Size)

                    If IsInChartMode() Then
                        'chart Mode
                        Draw.Brush = m_HeaderBackBrush
                        Draw.FillRectangle(m_DataRect)
                    End If

                    If ShowNormalGridContent() Then
                        DrawData(Draw)
                    End If

                    If m_ShowFilters Then
                        DrawFilters(Draw)
                    End If
                    If m_ShowPool Then
                        DrawPool(Draw)
                    End If
                    ' In OLAP style the row group captions are drawn in the OLAP block below, so
                    ' this guard keeps them from being painted twice.
                    If m_ShowRowGC AndAlso m_Style <> StyleTypes.OLAP Then
                        DrawRowGC(Draw)
                    End If


                    ' Column headers are painted after the data so they sit on top of any cell
                    ' content drawn near the header area.
                    If ShowNormalGridContent() AndAlso m_ShowHeaders Then
                        DrawColumns(Draw)
                    End If

                    ' OLAP parts come after the generic ones; each of these drawers clears its own
                    ' rectangle before drawing into it.
                    If m_Style = StyleTypes.OLAP Then
                        DrawRowsOLAP(Draw)
                        DrawColGC(Draw)
                        DrawRowGC(Draw)
                        DrawMeasures(Draw)
                    End If

                    ' While an external control is shown over the grid, the overlay rectangles and
                    ' borders below are skipped.
                    If IsExternalControlVisible() = False Then
                        'Draw rectangle around the focused cell
                        If Forms.FormHost.ControlPressed Then
                            ' The row outline appears only while Control is held and the last
                            ' navigation key was Down, Up or Space; m_KeyPressedRowHeader was set
                            ' by DrawDataRowHierarchical earlier in this same pass.
                            If m_KeyPressed = KeyPressed.Down OrElse m_KeyPressed = KeyPressed.Up OrElse m_KeyPressed = KeyPressed.Space Then
                                If Not (m_KeyPressedRowHeader Is Nothing) Then
                                    Draw.Pen = Pens.Black
                                    ' The rectangle spans the full data width and starts one pixel
                                    ' above the row; Intersect trims it to m_DataRect so a row
                                    ' scrolled partly out of view is not outlined outside the data
                                    ' area.
                                    Dim r As New Rectangle(m_DataRect.Left, m_KeyPressedRowHeader.m_Rect.Top - 1, m_DataRect.Width - 1, m_KeyPressedRowHeader.m_Rect.Height)
                                    r.Intersect(m_DataRect)
                                    Draw.DrawRectangle(r)
                                End If
                            End If
                        End If

                        'Draw Edit Cell
                        If ShowNormalGridContent() Then
                            If m_Editing AndAlso m_DrawEditCell Then
                                Draw.Pen = Pens.Black
                                ' The edit outline starts one pixel left of the column and one
                                ' pixel above the row, with the header's width and the row's
                                ' height, and is then trimmed to the data area.
                                Dim r As New Rectangle(m_CellHeader.m_Rect.Left - 1, m_CellRow.m_Rect.Top - 1, m_CellHeader.m_Rect.Width, m_CellRow.m_Rect.Height)
                                r.Intersect(m_DataRect)
                                Draw.DrawRectangle(r)
                            End If
                        End If

                        ' With both scrollbars visible, the square where they meet is covered by
                        ' neither; it is filled with the container colour, at x = right end of the
                        ' horizontal bar and y = bottom of the vertical bar.
                        If m_ScrollV.Visible AndAlso m_ScrollH.Visible Then
                            Draw.Brush = m_ContainerBackBrush
                            Draw.FillRectangle(m_ScrollH.Position.X + m_ScrollH.Size.Width, m_ScrollV.Position.Y + m_ScrollV.Size.Height, m_ScrollV.Size.Width, m_ScrollH.Size.Height)
                        End If

                        ' SkinTop adds up the heights of the bands stacked above the grid body;
                        ' for example filters 24 plus standard toolbar 28 gives 52, so the second
                        ' border starts at y = 52.
                        Dim SkinTop As Integer = 0
                        Dim w As Integer = Me.Size.Width

                        If m_ShowFilters Then
                            SkinTop += m_FiltersHeight
                        End If

                        If m_TB_Standard.Visible Then
                            SkinTop += m_TB_Standard.Size.Height
                        End If
                        If m_TB_FilterBar.Visible Then
                            SkinTop += m_TB_FilterBar.Size.Height
                        End If


                        ' The first call draws around the full control with BorderNone; the second
                        ' draws the normal border only around the area below the stacked bands.
                        Me.Skin.ControlSkin.DrawBorder(Draw, New Rectangle(0, 0, w, Me.Size.Height), ControlState.Normal, BorderStyle.BorderNone)
                        Me.Skin.ControlSkin.DrawBorder(Draw, New Rectangle(0, SkinTop, w, Me.Size.Height - SkinTop), ControlState.Normal)
                    End If
                End If
            Catch ex As Exception
                ' Errors are traced and not rethrown, so a paint failure leaves a partly drawn
                ' frame instead of ending the paint cycle.
                Me.TraceError(ex)
            End Try
        End Sub
        ''' <summary>
        ''' Only rules whose Index is -1 are disposed; other rules are only removed from the list,
        ''' not disposed. Every element is cast to TGRule, so any other element type throws.
        ''' </summary>
        Private Sub DisposeTemporaryRules(ByVal Rules As ArrayList)
            If Rules Is Nothing Then Exit Sub

            For i As Integer = 0 To Rules.Count - 1
                Dim Rule As Grid.TGRules.TGRule = CType(Rules(i), Grid.TGRules.TGRule)
                If Rule.Index = -1 Then Rule.Dispose()
            Next
            Rules.Clear()
            Rules = Nothing
        End Sub
        ''' <summary>
        ''' Returns the row highlight brush or Nothing. An out-of-range index or
        ''' m_IgnoreFocusDisplay gives Nothing. The current row gets Nothing if multi-select is on
        ''' and it is unselected, otherwise a focus brush when the control has focus, else the
        ''' no-focus brush. Any other row gets the no-focus brush only when it is selected under
        ''' multi-select.
        ''' </summary>
        Private Function GetFocusBrush(ByVal RowIndex As Integer) As Brush
            If RowIndex < 0 OrElse RowIndex >= m_Table.RowCount Then Return Nothing

            If m_IgnoreFocusDisplay Then
                Return Nothing
            End If

            If RowIndex = m_Table.CurrentRowIndex Then
                If MultiSelect AndAlso m_Table.Rows.Selected(RowIndex) = False Then
                    Return Nothing
                End If
                If HasFocus() Then
                    ' A separate focus brush is used whenever any rules are defined, so the
                    ' highlight can differ from rule-based cell colouring.
                    If m_Rules.Count > 0 Then
                        Return m_CurrentFocusBrushWithRules
                    Else
                        Return m_CurrentFocusBrush
                    End If
                Else
                    Return m_CurrentNoFocusBrush
                End If
            Else
                If MultiSelect AndAlso m_Table.Rows.Selected(RowIndex) Then
                    Return m_CurrentNoFocusBrush
                End If
            End If
            Return Nothing
        End Function
        Private Sub DrawLocked(ByVal Draw As Forms.Drawing)
            Dim Pen As Pen = Nothing
            Try
                ' The pen takes the current style's "Onlay" colour and is disposed in Finally
                ' because it is created here.
                Pen = New Pen(m_App.CurrentStyle.Colors.GetColor("Onlay"))
                Draw.Pen = Pen
                ' Width - 1 and Height - 1 keep the one-pixel outline inside the control's bounds.
                Draw.DrawRectangle(0, 0, Me.Size.Width - 1, Me.Size.Height - 1)

            Finally
                If Not Pen Is Nothing Then
                    Pen.Dispose()
                    Pen = Nothing
                End If
            End Try
        End Sub
        'Return the Data Rectangle that can show cells
        Private Function GetDrawableRectangle() As Rectangle
            ' The left edge of scrollable cells is the right edge of the last fixed column.
            ' Math.Min guards a fixed count larger than the header list: with 3 fixed columns but
            ' 2 headers, index 1 is used.
            Dim FirstColLeft As Integer = 0
            If m_FixColumns > 0 Then
                'Take fix columns into acccount
                FirstColLeft = m_ColumnHeaders(Math.Min(m_FixColumns, m_ColumnHeaders.Count) - 1).m_Rect.Right
            Else
                If m_RowGCHeaders.Count > 0 Then
                    ' With row group headers, the left edge moves right by the indentation at
                    ' GetUpperBound(0) - 1; for a four-element indentation array that is the
                    ' indentation for level 2.
                    FirstColLeft = m_DataRect.Left + GetRowIndention(m_RowIndentions.GetUpperBound(0) - 1)
                Else
                    FirstColLeft = m_DataRect.Left
                End If
            End If

            Return New Rectangle(FirstColLeft, m_DataRect.Top, m_DataRect.Right - FirstColLeft, m_DataRect.Height)
        End Function
        'Drawing Column GroupCaption
        Private Sub DrawColGC(ByVal Draw As Forms.Drawing)
            'Clear Zone
            Draw.Brush = m_ContainerBackBrush
            ' The zone is cleared first so headers that no longer exist do not remain on screen.
            Draw.FillRectangle(m_ColGCRect)

            'Display GC Cols
            DrawHeaders(m_ColGCHeaders, Draw, m_ColGCRect, "GC", False, True, "", True)
        End Sub
        Private Sub DrawMeasures(ByVal Draw As Forms.Drawing)
            'Clear Zone
            Draw.Brush = m_ContainerBackBrush
            Draw.FillRectangle(m_MeasuresGCRect)

            ' The caption handed to DrawHeaders defaults to the SUM text and switches to COUNT
            ' only when a first measure exists and is a count measure.
            Dim EmptyMeasureText As String = GetCaptionByKey("GridOLAPAggregationSUM")
            If (m_MeasuresHeaders.Count > 0) AndAlso IsCountMeasure(m_MeasuresHeaders(0)) Then
                EmptyMeasureText = GetCaptionByKey("GridOLAPAggregationCOUNT")
            End If
            'Display GC Measures
            DrawHeaders(m_MeasuresHeaders, Draw, m_MeasuresGCRect, "GCMeasure", False, False, EmptyMeasureText, False)
        End Sub

        Private Sub DrawPool(ByVal Draw As Forms.Drawing)
            'Clears Zone
            Draw.Brush = m_RowGCBackBrush
            ' The pool is cleared with the row group background brush, not the container brush.
            Draw.FillRectangle(m_PoolRect)
            If RowGCVisible Then
                ' A separator is drawn 2 px above the pool's bottom edge only while the row group
                ' area is visible.
                Draw.DrawSeparator(New Point(m_PoolRect.X + 2, m_PoolRect.Bottom - 2), m_PoolRect.Width - 2, False)
            End If


            ' An empty pool shows a centred placeholder: Y = top - 2 + CInt(height / 2) -
            ' CInt(font height / 2). With top 30, height 20 and font 13 this is 30 - 2 + 10 - 6 =
            ' 32, since CInt(6.5) rounds to 6.
            If m_PoolHeaders.Count <= 0 Then
                Draw.Font = m_HeaderFont
                ' The placeholder is drawn with the container brush as text colour, and the header
                ' font brush is restored right after.
                Draw.FontBrush = m_ContainerBackBrush
                Dim Text As String = GetCaptionByKey("BW2GridPoolContainerCaption")
                Dim Location As New Point(m_PoolRect.X, m_PoolRect.Y - 2 + CInt(m_PoolRect.Height / 2) - CInt(Draw.Font.Height / 2))
                Draw.DrawString(Location, Text, m_PoolRect)
                Draw.FontBrush = m_HeaderFontBrush
            Else
                DrawHeaders(m_PoolHeaders, Draw, m_PoolRect, "GC", True, False, "", False)
            End If
        End Sub

        Private Sub DrawRowGC(ByVal Draw As Forms.Drawing)
            ' OLAP style clears with the container colour; other styles use the row group
            ' background.
            If m_Style = StyleTypes.OLAP Then
                Draw.Brush = m_ContainerBackBrush
                Draw.FillRectangle(m_RowGCRect)
            Else
                'Clear zone
                Draw.Brush = m_RowGCBackBrush
                Draw.FillRectangle(m_RowGCRect)
            End If

            ' The placeholder caption appears only outside OLAP style; in OLAP an empty header
            ' list still goes through DrawHeaders.
            If m_RowGCHeaders.Count <= 0 AndAlso m_Style <> StyleTypes.OLAP Then
                Draw.Font = m_HeaderFont
                Draw.FontBrush = m_ContainerBackBrush
                Dim Text As String = GetCaptionByKey("BW2GridGroupContainerCaption")
                Dim Location As New Point(m_RowGCRect.X, m_RowGCRect.Y - 2 + CInt(m_RowGCRect.Height / 2) - CInt(Draw.Font.Height / 2))
                Draw.DrawString(Location, Text, m_RowGCRect)
                Draw.FontBrush = m_HeaderFontBrush
            Else
                'Display GC Rows
                DrawHeaders(m_RowGCHeaders, Draw, m_RowGCRect, "GC", m_Style <> StyleTypes.OLAP, True, "", m_Style = StyleTypes.OLAP)
            End If
        End Sub

        Private Sub DrawFilters(ByVal Draw As Forms.Drawing)
            Draw.Brush = m_ContainerBackBrush
            Draw.FillRectangle(m_FiltersRect)
            ' Two edges give a double-line frame: the outer one on the full rectangle and the
            ' inner one inset by 1 px with the flag inverted.
            Draw.DrawEdge(New Point(m_FiltersRect.X, m_FiltersRect.Y), New Size(m_FiltersRect.Width, m_FiltersRect.Height), True, 1)
            Draw.DrawEdge(New Point(m_FiltersRect.X + 1, m_FiltersRect.Y + 1), New Size(m_FiltersRect.Width - 2, m_FiltersRect.Height - 2), False, 1)
        End Sub

        Private Sub DrawRowsOLAP(ByVal Draw As Forms.Drawing)
            Dim PosVert As OblaTec.BW2Browser.Controls.Grid.Formatting.BorderFormat.BorderDrawPos

            'Volet Gauche (ligne de données)
            'Detraction du Grid des lignes (multiples cases)
            Draw.Brush = m_ContainerBackBrush
            ' The tree column is cleared before the early exits, so chart mode or an empty node
            ' set still erases old row headers.
            Draw.FillRectangle(m_TreeColRect)

            If IsInChartMode() Then Exit Sub
            If m_RowNodes.Count = 0 Then Exit Sub

            ' The clip region keeps row headers inside m_TreeColRect; Finally resets the clip and
            ' disposes the region even if drawing throws.
            Dim reg As New Region(m_TreeColRect)
            Try
                Draw.SetClip(reg)

                For i As Integer = 0 To m_VisibleRowsHeaders.Count - 1
                    ' Every header gets Middle; node index 0 adds Begin, and the last node, or a
                    ' root with no children, adds End. A grid whose only node is both index 0 and
                    ' last gets all three flags.
                    PosVert = OblaTec.BW2Browser.Controls.Grid.Formatting.BorderFormat.BorderDrawPos.Middle

                    'First ?
                    If m_VisibleRowsHeaders(i).m_Node.Index = 0 Then PosVert = PosVert Or OblaTec.BW2Browser.Controls.Grid.Formatting.BorderFormat.BorderDrawPos.Begin

                    'Last ?
                    If m_RowNodes.Item(0).ChildCount = 0 OrElse m_VisibleRowsHeaders(i).m_Node.Index = m_LastRowNodeIndex Then PosVert = PosVert Or OblaTec.BW2Browser.Controls.Grid.Formatting.BorderFormat.BorderDrawPos.End

                    DrawHeaderOLAPRow(m_VisibleRowsHeaders(i), Draw, PosVert, 0)
                Next
            Finally
                Draw.ResetClip()
                reg.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' OLAP draws only with at least one measure; hierarchical and normal need visible columns,
        ''' visible rows and a root with children. AndAlso means the root is read only after both
        ''' lists are known to be non-empty. Any other style draws no data.
        ''' </summary>
        Private Sub DrawData(ByVal Draw As Forms.Drawing)
            If m_Style = StyleTypes.OLAP Then
                If m_MeasuresHeaders.Count > 0 Then
                    DrawDataOLAP(Draw)
                End If
            ElseIf m_Style = StyleTypes.Hierarchical Then
                If m_VisibleColumnsHeaders.Count > 0 AndAlso m_VisibleRowsHeaders.Count > 0 AndAlso m_RowNodes.Item(0).ChildCount > 0 Then
                    DrawDataHierarchal(Draw)
                End If
            ElseIf m_Style = StyleTypes.Normal Then
                If m_VisibleColumnsHeaders.Count > 0 AndAlso m_VisibleRowsHeaders.Count > 0 AndAlso m_RowNodes.Item(0).ChildCount > 0 Then
                    DrawDataNormal(Draw)
                End If
            End If

        End Sub
        Private Sub DrawDataHierarchal(ByVal Draw As Forms.Drawing)
            Dim Rules As ArrayList = Nothing
            ' Indentations are recalculated before the row loop so GetRowIndention matches the
            ' current node levels.
            SetRowIndentions()

            For i As Integer = 0 To m_VisibleRowsHeaders.Count - 1
                Dim RowHeader As Grid.TGHeaders.TGHeader = m_VisibleRowsHeaders(i)
                Dim RowSelectionBrush As Brush
                Try

                    ' The node's DataLink is the table row index; GetFocusBrush returns Nothing
                    ' when it lies outside the table.
                    RowSelectionBrush = GetFocusBrush(m_RowNodes.Item(RowHeader.m_FieldIndex).DataLink)

                    Dim PosVert As OblaTec.BW2Browser.Controls.Grid.Formatting.BorderFormat.BorderDrawPos = OblaTec.BW2Browser.Controls.Grid.Formatting.BorderFormat.BorderDrawPos.Middle
                    'First
                    If RowHeader.m_Node.Index = m_RowNodes.Item(0).Children(0) Then PosVert = PosVert Or OblaTec.BW2Browser.Controls.Grid.Formatting.BorderFormat.BorderDrawPos.Begin
                    'Last ?
                    If m_RowNodes.Item(0).ChildCount = 0 OrElse RowHeader.m_Node.Index = m_LastRowNodeIndex Then PosVert = PosVert Or OblaTec.BW2Browser.Controls.Grid.Formatting.BorderFormat.BorderDrawPos.End

                    ' Rules are fetched per row, and the Finally below disposes the temporary ones
                    ' after every row, even when drawing fails.
                    Rules = GetMatchingRules(RowHeader.m_Node, "")
                    Dim DoIndent As Boolean = True
                    Dim FirstLevelIndent As Boolean = False

                    ' The Outlook styles turn off indentation, and their level-1 rows are drawn as
                    ' Outlook group headers.
                    Select Case m_DrawingStyle
                        Case DrawingStyleTypes.Outlook, DrawingStyleTypes.OutlookAndHierarchy
                            DoIndent = False
                            If RowHeader.m_Node.Level = 1 Then
                                FirstLevelIndent = True
                            End If
                        Case DrawingStyleTypes.OutlookAndHierarchy
                            If RowHeader.m_Node.Level = 1 Then
                                FirstLevelIndent = True
                            End If
                    End Select

                    ' Precedence: level-1 Outlook group header first, then the big-icons layout,
                    ' otherwise the ordinary cell-by-cell row.
                    If FirstLevelIndent Then
                        DrawOutlookHeaderHierarchal(RowHeader, Draw, Rules, PosVert)

                    ElseIf m_DrawingStyle = DrawingStyleTypes.OutlookBigIcons Then
                        DrawOutlookBigIconsDataRowHierarchical(Draw, RowHeader, Rules, RowSelectionBrush, PosVert, DoIndent)
                    Else
                        DrawDataRowHierarchical(Draw, RowHeader, Rules, RowSelectionBrush, PosVert, DoIndent, False)
                    End If

                Catch ex As Exception
                    ' A failing row is traced and the loop goes on with the next row.
                    Me.TraceError(ex)
                Finally
                    DisposeTemporaryRules(Rules)
                End Try
            Next
        End Sub


        ''' <summary>
        ''' Draws every visible column cell of one row. OverDrawing is set at the first OverCells
        ''' column and cleared at the next Normal column; LeaveEmpty columns change neither. On an
        ''' aggregation row with columns Normal, OverCells, LeaveEmpty, Normal, the LeaveEmpty cell
        ''' is skipped because OverDrawing is still on.
        ''' </summary>
        Private Sub DrawDataRowHierarchical(ByVal Draw As Forms.Drawing, _
                                                    ByVal RowHeader As Grid.TGHeaders.TGHeader, _
                                                    ByVal Rules As ArrayList, _
                                                    ByVal RowSelectionBrush As Brush, _
                                                    ByVal PosVert As OblaTec.BW2Browser.Controls.Grid.Formatting.BorderFormat.BorderDrawPos, _
                                                    Optional ByVal DoIndent As Boolean = True, _
                                                    Optional ByVal WithoutFirstLevel As Boolean = False)


            If m_VisibleColumnsHeaders.Count <= 0 Then Exit Sub

            Dim OverDrawing As Boolean = False
            For j As Integer = 0 To m_VisibleColumnsHeaders.Count - 1
                'Parcourt des colonnes pour chaque ligne 
                Dim ColumnHeader As Grid.TGHeaders.TGHeader = m_VisibleColumnsHeaders(j)

                ' Extra cell formats come from the row's matching rules for this row and column
                ' pair.
                Dim AdditionalFormats() As Grid.Formatting.DataRowFormat = GetAdditionalFormats(RowHeader.m_Node, ColumnHeader, Rules, Nothing)

                Dim PosHorz As OblaTec.BW2Browser.Controls.Grid.Formatting.BorderFormat.BorderDrawPos = GetHorizontalPosition(j)


                'Debut du Dessinge d'une ligne
                If ColumnHeader.m_CellType = Grid.TGHeaders.TGHeader.CellType.OverCells AndAlso Not OverDrawing Then
                    'Début
                    OverDrawing = True

                ElseIf ColumnHeader.m_CellType = Grid.TGHeaders.TGHeader.CellType.Normal Then
                    If OverDrawing Then
                        'Fin
                        OverDrawing = False
                    End If
                End If


                ' On aggregation rows, LeaveEmpty columns show no content; every other row and
                ' column pair draws its value.
                If Not (IsAggregationRow(RowHeader.m_Node) AndAlso ColumnHeader.m_CellType = Grid.TGHeaders.TGHeader.CellType.LeaveEmpty) Then
                    ' The indented path applies only to columns flagged m_Indent, and only when
                    ' the caller allows indentation; the Outlook styles pass False.
                    If ColumnHeader.m_Indent AndAlso DoIndent Then
                        Dim curFont As Font
                        Dim boldFont As Font
                        ' Parent rows use a bold copy of the current font; after the cell, the
                        ' bold font is disposed and the original font is restored.
                        If RowHeader.m_Node.ChildCount > 0 Then
                            curFont = Draw.Font
                            boldFont = New Font(curFont, curFont.Style Or FontStyle.Bold)
                            Draw.Font = boldFont
                        End If

                        Dim IndentPixels As Integer
                        ' The indentation for the node's level is passed to the cell drawer as its
                        ' indent in pixels.
                        IndentPixels = GetRowIndention(RowHeader.m_Node.Level)

                        DrawDataCellNormal(RowHeader, ColumnHeader, Draw, m_DataRect, AdditionalFormats, RowSelectionBrush, Nothing, PosHorz, PosVert, IndentPixels)

                        ' Clipping to this column over the full data height keeps the expand or
                        ' collapse picture out of neighbouring columns.
                        Dim r As New Region(New Rectangle(ColumnHeader.m_Rect.Left, m_DataRect.Top, ColumnHeader.m_Rect.Width, m_DataRect.Height))

                        Try
                            Draw.SetClip(r)
                            If RowHeader.m_Node.ChildCount > 0 AndAlso m_IndentRows Then
                                ' The picture sits at the parent level's indentation (Level - 1),
                                ' so for a level 2 node it lands at the level 1 offset, left of
                                ' the level 2 text.
                                Dim Indent As Integer = GetRowIndention(RowHeader.m_Node.Level - 1)

                                Dim PicToDraw As Bitmap = Nothing
                                ' Expanded nodes show the collapse picture and collapsed nodes the
                                ' expand picture.
                                If RowHeader.m_Node.Expanded Then
                                    PicToDraw = m_PicCollapse
                                Else
                                    PicToDraw = m_PicExpand
                                    If IsAnyChildSelected(RowHeader.m_Node.Children(0)) Then
                                        ' When IsAnyChildSelected is true for the first child, a
                                        ' square of the no-focus brush, inset 3 px and 5 px
                                        ' smaller than the picture, is painted behind the icon.
                                        Draw.GetGraphics().FillRectangle(m_CurrentNoFocusBrush, Indent + ColumnHeader.m_Rect.Left + 3, RowHeader.m_Rect.Top + 3, m_PicExpand.Size.Width - 5, m_PicExpand.Size.Height - 5)
                                    End If
                                End If

                                ' The picture is placed one pixel below the row's top.
                                Draw.DrawPicture(New Point(Indent + ColumnHeader.m_Rect.Left, RowHeader.m_Rect.Top + 1), PicToDraw)
                            End If
                        Finally
                            Draw.ResetClip()
                            r.Dispose()
                        End Try


                        If RowHeader.m_Node.ChildCount > 0 Then
                            boldFont.Dispose()
                            Draw.Font = curFont
                        End If
                    Else
                        'Dessine toujours normalement ??
                        DrawDataCellNormal(RowHeader, ColumnHeader, Draw, m_DataRect, AdditionalFormats, RowSelectionBrush, Nothing, PosHorz, PosVert, 0)
                    End If

                Else
                    'LeaveEmpty
                    If Not OverDrawing Then
                        ' A LeaveEmpty cell outside an over-cell run is still drawn empty, with
                        ' its borders and row selection brush, so the highlight runs unbroken
                        ' across the row; the renderer is disposed in Finally.
                        Dim r As Grid.Formatting.FormatRenderer = m_Formatting.GetCellRenderer(ColumnHeader.m_Node, RowHeader.m_Node, AdditionalFormats)
                        Try
                            Dim rctDraw As New Rectangle(ColumnHeader.m_Rect.Left, RowHeader.m_Rect.Top, ColumnHeader.m_Rect.Width, RowHeader.m_Rect.Height)
                            r.DrawEmpty(Draw, rctDraw, RowSelectionBrush, PosHorz, PosVert)
                        Finally
                            r.Dispose()
                        End Try


                    End If
                End If

            Next

            ' The header of the row matching the last key-navigated node is stored for the outline
            ' OnRefresh draws after the data pass.
            If m_KeyPressed = KeyPressed.Down OrElse m_KeyPressed = KeyPressed.Up OrElse m_KeyPressed = KeyPressed.Space Then
                If m_KeyPressedNodeIndex = RowHeader.m_Node.Index Then
                    m_KeyPressedRowHeader = RowHeader
                End If
            End If
        End Sub
        ''' <summary>
        ''' Draws the row as one cell across the data width, with one picture and one text collected
        ''' from the visible columns.
        ''' </summary>
        Private Sub DrawOutlookBigIconsDataRowHierarchical(ByVal Draw As Forms.Drawing, _
                                                    ByVal RowHeader As Grid.TGHeaders.TGHeader, _
                                                    ByVal Rules As ArrayList, _
                                                    ByVal RowSelectionBrush As Brush, _
                                                    ByVal PosVert As OblaTec.BW2Browser.Controls.Grid.Formatting.BorderFormat.BorderDrawPos, _
                                                    Optional ByVal DoIndent As Boolean = True)


            If m_VisibleColumnsHeaders Is Nothing Then Exit Sub

            ' DataLink is the table row; an out-of-range value exits without drawing anything.
            Dim RowIndex As Integer = m_RowNodes.Item(RowHeader.m_FieldIndex).DataLink

            If RowIndex < 0 OrElse RowIndex >= m_Table.RowCount Then
                Exit Sub
            End If

            Dim PicToDraw As Bitmap = Nothing
            Dim TextToDraw As String = ""
            Dim ColumnHeaderToDraw As Grid.TGHeaders.TGHeader = Nothing
            Dim ColumnIndexToDraw As Integer = 0

            'For all columns : first col to vertically show the icon
            For j As Integer = 0 To m_VisibleColumnsHeaders.Count - 1
                Dim ColumnHeader As Grid.TGHeaders.TGHeader = m_VisibleColumnsHeaders(j)
                If PicToDraw Is Nothing AndAlso ColumnHeader.m_PictureBehaviour <> PictureBehaviour.none Then
                    ColumnHeaderToDraw = ColumnHeader
                    ColumnIndexToDraw = j
                    PicToDraw = GetPicture(ColumnHeader, RowHeader)
                Else
                    If (PicToDraw Is Nothing OrElse TextToDraw = "") AndAlso ColumnHeader.PrefixIconColumn IsNot Nothing Then
                        ColumnHeaderToDraw = ColumnHeader
                        ColumnIndexToDraw = j
                        PicToDraw = GetPrefixPicture(ColumnHeader, RowIndex)
                        Dim ValueMod As Object = m_Table.GetValue(RowIndex, ColumnHeader.m_FieldIndex)
                        TextToDraw = GetFormattedText(ValueMod, ColumnHeader.ValueFormat(False), -1, False)
                    ElseIf TextToDraw = "" Then
                        ColumnHeaderToDraw = ColumnHeader
                        ColumnIndexToDraw = j
                        Dim ValueMod As Object = m_Table.GetValue(RowIndex, ColumnHeader.m_FieldIndex)
                        TextToDraw = GetFormattedText(ValueMod, ColumnHeader.ValueFormat(False), -1, False)
                    End If
                End If
                If PicToDraw IsNot Nothing AndAlso TextToDraw <> "" Then
                    Exit For
                End If
            Next
            If ColumnHeaderToDraw Is Nothing Then
                Exit Sub
            End If

            ' Formats, border position and renderer all come from the chosen column, so rules are
            ' matched against that column only.
            Dim AdditionalFormats() As Grid.Formatting.DataRowFormat = GetAdditionalFormats(RowHeader.m_Node, ColumnHeaderToDraw, Rules, Nothing)
            Dim PosHorz As OblaTec.BW2Browser.Controls.Grid.Formatting.BorderFormat.BorderDrawPos = GetHorizontalPosition(ColumnIndexToDraw)
            Dim r As Grid.Formatting.FormatRenderer = m_Formatting.GetCellRenderer(ColumnHeaderToDraw.m_Node, RowHeader.m_Node, AdditionalFormats)

            ' The width leaves out the vertical scrollbar when it is shown, so centred content is
            ' not hidden under it.
            Dim w As Integer = m_DataRect.Width
            If m_ScrollV.Visible Then
                w -= Me.m_ScrollV.Rect.Width
            End If
            Dim rctDraw As New Rectangle(m_DataRect.Left, RowHeader.m_Rect.Top, w, RowHeader.m_Rect.Height)
            ' The clip region is the data rectangle; the region and the renderer are disposed at
            ' the end.
            Dim Reg As Region = New Region(m_DataRect)

            ' Picture and text use the vertical layout with the big Outlook picture size; a
            ' picture alone or text alone is drawn centred, and with neither nothing is drawn.
            If Not (PicToDraw Is Nothing) AndAlso TextToDraw <> "" Then
                r.DrawVertical(Draw, rctDraw, PicToDraw, New Size(m_OutlookStyleBIG_PicSize, m_OutlookStyleBIG_PicSize), TextToDraw, TextAlignment.Center, 0, 0, RowSelectionBrush, Nothing, PosHorz, PosVert, Reg, 0)
            ElseIf Not (PicToDraw Is Nothing) Then
                r.Draw(Draw, rctDraw, PicToDraw, TextAlignment.Center, 0, 0, RowSelectionBrush, Nothing, PosHorz, PosVert, Reg)
            ElseIf TextToDraw <> "" Then
                r.Draw(Draw, rctDraw, TextToDraw, TextAlignment.Center, 0, 0, RowSelectionBrush, Nothing, PosHorz, PosVert, Reg, -1)
            End If

            Reg.Dispose()
            r.Dispose()
        End Sub
        ''' <summary>
        ''' Draws each visible row and column intersection with the display value of the first
        ''' measure from m_OLAPTable.
        ''' </summary>
        Private Sub DrawDataOLAP(ByVal Draw As Forms.Drawing)
            Dim PosHorz As OblaTec.BW2Browser.Controls.Grid.Formatting.BorderFormat.BorderDrawPos
            Dim PosVert As OblaTec.BW2Browser.Controls.Grid.Formatting.BorderFormat.BorderDrawPos
            If m_OLAPTable Is Nothing Then Exit Sub

            For i As Integer = 0 To m_VisibleRowsHeaders.Count - 1
                Dim RowHeader As Grid.TGHeaders.TGHeader = m_VisibleRowsHeaders(i)
                For j As Integer = 0 To m_VisibleColumnsHeaders.Count - 1
                    Dim ColumnHeader As Grid.TGHeaders.TGHeader = m_VisibleColumnsHeaders(j)
                    Dim r As Grid.Formatting.FormatRenderer = m_Formatting.GetCellRenderer(ColumnHeader.m_Node, RowHeader.m_Node, Nothing)
                    ' Totals are forced when zero values are shown, or when either node has
                    ' children. A leaf row crossed with a leaf column with m_OLAPShowZeroValues
                    ' off passes False.
                    Dim ForceTotals As Boolean = m_OLAPShowZeroValues
                    If Not ForceTotals Then
                        ForceTotals = RowHeader.m_Node.ChildCount > 0 OrElse ColumnHeader.m_Node.ChildCount > 0
                    End If
                    Dim Value As String = m_OLAPTable.GetDisplayValue(RowHeader.m_Node.Index, ColumnHeader.m_Node.Index, m_MeasuresHeaders(0).m_MeasureIndex, m_MeasuresHeaders(0).ValueFormat(False), ForceTotals)
                    Dim rctDraw As New Rectangle(ColumnHeader.m_Rect.Left, RowHeader.m_Rect.Top, ColumnHeader.m_Rect.Width, RowHeader.m_Rect.Height)
                    PosHorz = Grid.Formatting.BorderFormat.BorderDrawPos.Middle
                    ' Border flags follow the same rule for columns and rows: index 0 adds Begin,
                    ' and the last node, or a root with no children, adds End.
                    If ColumnHeader.m_Node.Index = 0 Then PosHorz = PosHorz Or Grid.Formatting.BorderFormat.BorderDrawPos.Begin
                    If m_ColNodes.Item(0).ChildCount = 0 OrElse ColumnHeader.m_Node.Index = m_LastColNodeIndex Then PosHorz = PosHorz Or Grid.Formatting.BorderFormat.BorderDrawPos.End

                    PosVert = Grid.Formatting.BorderFormat.BorderDrawPos.Middle
                    'First ?
                    If RowHeader.m_Node.Index = 0 Then PosVert = PosVert Or OblaTec.BW2Browser.Controls.Grid.Formatting.BorderFormat.BorderDrawPos.Begin
                    'Last ?
                    If m_RowNodes.Item(0).ChildCount = 0 OrElse RowHeader.m_Node.Index = m_LastRowNodeIndex Then PosVert = PosVert Or OblaTec.BW2Browser.Controls.Grid.Formatting.BorderFormat.BorderDrawPos.End

                    ' Cell alignment follows the first measure header when one exists, otherwise
                    ' right alignment.
                    If (Not m_MeasuresHeaders Is Nothing) AndAlso m_MeasuresHeaders.Count > 0 Then
                        r.Draw(Draw, rctDraw, Value, m_MeasuresHeaders(0).m_Alignment, 0, 0, Nothing, Nothing, PosHorz, PosVert, Nothing, -1)
                    Else
                        r.Draw(Draw, rctDraw, Value, TextAlignment.Right, 0, 0, Nothing, Nothing, PosHorz, PosVert, Nothing, -1)
                    End If
                    r.Dispose()

                Next
            Next
            Draw.ResetClip()
        End Sub
    End Class
End Namespace
