' Fills Word tables from tabular data or from a tree grid hosted by a business item, and applies
' table formatting. Each FillTable chooses the columns to show, sizes the Word table, writes data
' cells by walking the current Word selection, and then writes the header row from captions. The
' variants that take MaxRows wrap long data into side-by-side blocks of columns, each block
' holding up to MaxRows data rows. The wrapped variants call SetRowValues right after
' AddDimensions with no selection step of their own, so they depend on the selection those calls
' leave behind. Option Strict Off lets Word objects be used late-bound as Object and in untyped
' For Each loops.
Option Strict Off

Imports OblaTec.BW2Global
Imports ODBC = OblaTec.BW2Browser.Tools.ODBC.WClient
Namespace Tools.OfficeIntegration.Word
    Partial Public Class Document
        Partial Public Class WTables
            Implements IDisposable
            ''' <summary>
            ''' Splits the start cell into ColumnsCount columns on one row, then lets AddRows add
            ''' rows for RowCount under the same MaxRows limit, so the table has the full width of
            ''' all blocks before values are written.
            ''' </summary>
            Private Sub AddDimensions(ByVal WTB As Table, ByVal r As Range, ByVal ColumnsCount As Integer, ByVal RowCount As Integer, ByVal MaxRows As Integer)
                WTB.SplitCells(r, 1, ColumnsCount)
                AddRows(WTB, r, RowCount, MaxRows)

            End Sub

            ''' <summary>
            ''' Writes one value per selected Word cell, working out which data row and column the
            ''' cell shows from its position in the table. With the header, row 2 maps to data row
            ''' 0. Example with ColumnsCount 3, MaxRows 10 and a header: the cell at row 2, column 4
            ''' gives column 3, which crosses the block edge, so it becomes column 0 of the second
            ''' block and data row 0 + 10 = 10. Column 7 crosses again and becomes data row 20.
            ''' </summary>
            Private Sub SetRowValues(ByVal IsGrid As Boolean, ByVal Table As Tools.Table, ByVal ColumnsCount As Integer, ByVal Columns As ArrayList, ByVal MaxRows As Integer, ByVal WithHeader As Boolean)
                Dim CurrentColumnName As Integer
                Dim RowLoop As Integer = 0
                Dim CurrentRow As Integer
                Dim RowOffset As Integer
                Dim ColumnBase As Integer
                Dim ColumnOffset As Integer
                Dim StartCounter As Integer = 1
                If WithHeader Then StartCounter += 1
                ' Cells are visited row by row and left to right, so the block base and offset
                ' only need resetting when the row changes.
                For Each c In m_Document.Application.InnerApplication.Selection.Cells
                    CurrentRow = c.Row.Index
                    If CurrentRow <> RowLoop Then
                        RowLoop = CurrentRow
                        ColumnBase = 0
                        ColumnOffset = 0
                    End If
                    CurrentColumnName = c.Column.Index - 1 - ColumnBase
                    RowOffset = CurrentRow - StartCounter + ColumnOffset
                    ' Only one block is crossed per cell. This holds because columns arrive in
                    ' order and each block has exactly ColumnsCount columns.
                    If CurrentColumnName >= ColumnsCount Then
                        ColumnBase += ColumnsCount
                        ColumnOffset += MaxRows
                        CurrentColumnName -= ColumnsCount
                        RowOffset += MaxRows
                    End If
                    Dim Target As New Range(m_Document.Application, c.Range)
                    If IsGrid Then
                        ' Columns is indexed only within the first ColumnsCount entries, so each
                        ' block reuses the field index of the original columns.
                        Dim TreeGridColumn As OblaTec.BW2Browser.Controls.TreeGridColumn = CType(Columns(CurrentColumnName), OblaTec.BW2Browser.Controls.TreeGridColumn)
                        ' The final flag marks cells that hold a check box, or for plain tables a
                        ' Boolean column.
                        Me.SetValue(Target, Table, RowOffset, TreeGridColumn.FieldIndex, TreeGridColumn.IsCheckBox)
                    Else
                        Dim TableColumn As Tools.Column = CType(Columns(CurrentColumnName), Tools.Column)
                        Me.SetValue(Target, Table, RowOffset, TableColumn.Index, TableColumn.DataType = DataTypeEnum.tBoolean)
                    End If
                Next

            End Sub

            ''' <summary>
            ''' Fills the first row of R with captions, taking the Columns entry that matches each
            ''' cell's zero-based column. The list must therefore have an entry for every header
            ''' cell, including any appended block columns. In captions, "¦" is turned into a line
            ''' break.
            ''' </summary>
            Private Sub SetHeaderValues(ByVal R As Range, ByVal IsGrid As Boolean, ByVal Columns As ArrayList, Optional ByVal VisibleColumns As Hashtable = Nothing)
                Dim Row = R.InnerRange.Rows.Item(1)
                For Each c In Row.Cells
                    If IsGrid Then
                        Dim TreeGridColumn As OblaTec.BW2Browser.Controls.TreeGridColumn = CType(Columns(c.Column.Index - 1), OblaTec.BW2Browser.Controls.TreeGridColumn)
                        c.Range.Text = Replace(TreeGridColumn.CurrentCaption, "¦", vbCrLf)
                    Else
                        ' For plain tables, captions come from VisibleColumns keyed by column
                        ' name. Without that map the header cells stay unchanged.
                        If VisibleColumns IsNot Nothing Then
                            Dim TableColumn As Tools.Column = CType(Columns(c.Column.Index - 1), Tools.Column)
                            Dim c_text As String = CType(VisibleColumns(TableColumn.Name), String)
                            c.Range.Text = Replace(c_text, "¦", vbCrLf)
                        End If
                    End If
                Next
            End Sub

            ''' <summary>
            ''' Keeps the table's own column order but only the columns named in VisibleColumns,
            ''' then hands off to the unwrapped overload. An empty map leaves the Word table
            ''' untouched and returns True. A Nothing map throws on Count, which is caught, so the
            ''' result is False.
            ''' </summary>
            Public Function FillTable(ByVal WTB As Table, ByVal r As Range, ByVal ColumnsCount As Integer, ByVal Table As Tools.Table, ByVal VisibleColumns As Hashtable, Optional ByVal WithHeader As Boolean = True) As Boolean
                Dim res As Boolean = True
                Try
                    If VisibleColumns.Count > 0 Then
                        ' This value is replaced by the delegated result and only matters if the
                        ' list building throws first.
                        res = Table.RowCount > 0
                        Dim TempOrdered As New ArrayList
                        For i As Integer = 0 To Table.Columns.Count - 1
                            Dim C As Tools.Column = Table.Columns.Column(i)
                            If VisibleColumns.ContainsKey(C.Name) Then TempOrdered.Add(C)
                        Next
                        res = FillTable(WTB, r, ColumnsCount, Table, TempOrdered, VisibleColumns, WithHeader)
                    End If
                Catch ex As Exception
                    m_Document.Application.Portal.Trace.BW2Trace(ex, Me)
                    Return False
                End Try
                Return res
            End Function

            ''' <summary>
            ''' Unwrapped layout: one Word row per data row, plus one header row when WithHeader is
            ''' set. The result is True only when the table has at least one row, and it is False on
            ''' any error.
            ''' </summary>
            Public Function FillTable(ByVal WTB As Table, ByVal r As Range, ByVal ColumnsCount As Integer, ByVal Table As Tools.Table, ByVal ColumnsOrdered As ArrayList, ByVal VisibleColumns As Hashtable, Optional ByVal WithHeader As Boolean = True) As Boolean
                Dim res As Boolean = True
                Try
                    If VisibleColumns.Count > 0 Then
                        res = Table.RowCount > 0
                        Dim rc As Integer = Table.RowCount
                        If WithHeader Then rc += 1
                        ' A MaxRows of 0 means no wrapping, so SetRowValues below never crosses
                        ' into a second block.
                        AddRows(WTB, r, rc, 0)
                        ' Selects the cells that SetRowValues walks, covering only the first
                        ' ColumnsCount columns.
                        WTB.SelectCells(1, WTB.RowsCount - 1, 1, ColumnsCount)
                        SetRowValues(False, Table, ColumnsCount, ColumnsOrdered, 0, WithHeader)
                        ' Headers are written after the data, so the header row is not part of the
                        ' value selection.
                        If WithHeader Then SetHeaderValues(r, False, ColumnsOrdered, VisibleColumns)
                        Dim begin As Integer = ColumnsCount + 1
                        ' Every table column past ColumnsCount is merged down its full height, so
                        ' spare columns that the start range may already have do not show empty
                        ' cells.
                        For i As Integer = begin To WTB.ColumnsCount
                            WTB.MergeCells(i, 1, WTB.RowsCount, True)
                        Next
                    End If
                Catch ex As Exception
                    m_Document.Application.Portal.Trace.BW2Trace(ex, Me)
                    Return False
                End Try
                Return res
            End Function

            ''' <summary>
            ''' Wrapped layout for plain tables. The header is always written. initialBase keeps the
            ''' column count from before AppendColumns, and it is used as the block width when
            ''' mapping cells. The count read afterwards sets the full Word table width.
            ''' </summary>
            Public Function FillTable(ByVal WTB As Table, ByVal r As Range, ByVal Table As Tools.Table, ByVal ColumnsOrdered As ArrayList, ByVal VisibleColumns As Hashtable, ByVal MaxRows As Integer) As Boolean
                Dim res As Boolean = True
                Try
                    If VisibleColumns.Count > 0 Then
                        res = Table.RowCount > 0
                        Dim initialBase As Integer = ColumnsOrdered.Count
                        AppendColumns(ColumnsOrdered, Table.RowCount, MaxRows)
                        AddDimensions(WTB, r, ColumnsOrdered.Count, Table.RowCount, MaxRows)
                        SetRowValues(False, Table, initialBase, ColumnsOrdered, MaxRows, True)
                        SetHeaderValues(r, False, ColumnsOrdered, VisibleColumns)
                    End If
                Catch ex As Exception
                    m_Document.Application.Portal.Trace.BW2Trace(ex, Me)
                    Return False
                End Try
                Return res
            End Function

            ''' <summary>
            ''' Same column filtering as the unwrapped wrapper, but delegates to the wrapped
            ''' overload with MaxRows.
            ''' </summary>
            Public Function FillTable(ByVal WTB As Table, ByVal r As Range, ByVal Table As Tools.Table, ByVal VisibleColumns As Hashtable, ByVal MaxRows As Integer) As Boolean
                Dim res As Boolean = True
                Try
                    If VisibleColumns.Count > 0 Then
                        res = Table.RowCount > 0
                        Dim TempOrdered As New ArrayList

                        For i As Integer = 0 To Table.Columns.Count - 1
                            Dim C As Tools.Column = Table.Columns.Column(i)
                            If VisibleColumns.ContainsKey(C.Name) Then TempOrdered.Add(C)
                        Next
                        res = FillTable(WTB, r, Table, TempOrdered, VisibleColumns, MaxRows)
                    End If
                Catch ex As Exception
                    m_Document.Application.Portal.Trace.BW2Trace(ex, Me)
                    Return False
                End Try
                Return res
            End Function

            ''' <summary>
            ''' Fills from the tree grid named TreeGridName on the item's host form. If the item has
            ''' no host, it is shown for the duration of the call. The Finally block hides it again,
            ''' and this also runs on the early Return False paths. The result is False when the
            ''' grid is missing, cannot be cast or is fully protected.
            ''' </summary>
            Friend Function FillTable(ByVal WTB As Table, ByVal r As Range, ByVal BItem As BusinessObjects.BusinessItem, ByVal TreeGridName As String, ByVal MaxRows As Integer) As Boolean
                Dim CloseWhenReady As Boolean = (BItem.Host Is Nothing)
                Dim res As Boolean = True
                Try
                    If CloseWhenReady Then BItem.Show(True)
                    If Not BItem.Host.ControlNames.ContainsKey(TreeGridName) Then Return False
                    Dim t As Controls.TreeGrid = Nothing
                    Try
                        t = CType(BItem.Host.Control(TreeGridName), Controls.TreeGrid)
                    Catch ex As Exception
                        m_Document.Application.Portal.Trace.BW2Trace(ex, Me)
                        Return False
                    End Try
                    If (t Is Nothing) OrElse t.Protection = Forms.RoleProtector.ProtectionLevel.FullProtection Then
                        Return False
                    End If

                    ' Reloads the grid so the values copied below are current.
                    t.RefreshData()
                    Dim TempOrdered As New ArrayList
                    For i As Integer = 0 To t.Columns.Count - 1
                        Dim tgcoOrdered As Controls.TreeGridColumn = t.Columns.Item(i)
                        ' Picture columns are left out unless they are check boxes. A column whose
                        ' trimmed caption matches "attachmentcount", in any case, is also skipped.
                        If Not tgcoOrdered.IsPicture OrElse tgcoOrdered.IsCheckBox Then
                            If String.Compare(tgcoOrdered.CurrentCaption.Trim, "attachmentcount", True) = 0 Then
                                Continue For
                            Else
                                TempOrdered.Add(tgcoOrdered)
                            End If

                        End If
                    Next

                    Dim CurrentBase As Integer = TempOrdered.Count
                    AppendColumns(TempOrdered, t.InnerTable.RowCount, MaxRows)
                    If TempOrdered.Count > 0 Then
                        res = (t.InnerTable.RowCount > 0)
                        AddDimensions(WTB, r, TempOrdered.Count, t.InnerTable.RowCount, MaxRows)
                        ' With no rows the table is still sized and given headers, but no cell
                        ' values are written, and the result is False.
                        If res Then SetRowValues(True, t.InnerTable, CurrentBase, TempOrdered, MaxRows, True)
                        SetHeaderValues(r, True, TempOrdered)
                        ' Alignment is applied only for grids, because only TreeGridColumn carries
                        ' an alignment.
                        SetAlignment(WTB, TempOrdered)

                    End If
                Catch ex As Exception
                    m_Document.Application.Portal.Trace.BW2Trace(ex, Me)
                    Return False
                Finally
                    If CloseWhenReady AndAlso BItem.Host IsNot Nothing Then
                        BItem.Hide()
                    End If
                End Try
                Return res
            End Function
            ''' <summary>
            ''' Number of column blocks needed. For example, 25 rows with MaxRows 10 gives
            ''' Ceiling(2.5) = 3. A MaxRows of 0 or less, or a row count that fits, gives 1.
            ''' </summary>
            Private Function GetColumnsFactor(ByVal RowCount As Integer, ByVal MaxRows As Integer) As Integer
                If MaxRows > 0 Then
                    If RowCount > MaxRows Then
                        Return CInt(Math.Ceiling(RowCount / MaxRows))
                    End If
                End If
                Return 1
            End Function
            ''' <summary>
            ''' Selects each table column in turn and aligns its paragraphs from the matching grid
            ''' column. GridColumns needs at least as many entries as the table has columns.
            ''' Alignment values other than left, center and right leave the column unchanged.
            ''' </summary>
            Private Sub SetAlignment(ByVal WTB As Table, ByVal GridColumns As ArrayList)
                For i As Integer = 1 To WTB.ColumnsCount
                    WTB.SelectColumn(i)
                    Dim tgc As Controls.TreeGridColumn = CType(GridColumns(i - 1), Controls.TreeGridColumn)
                    Select Case tgc.Alignment
                        Case Controls.TextAlignment.Left
                            m_Document.Application.InnerApplication.Selection.Paragraphs.Alignment = Range.sParagraphs.ParagraphAlignment.Left
                        Case Controls.TextAlignment.Center
                            m_Document.Application.InnerApplication.Selection.Paragraphs.Alignment = Range.sParagraphs.ParagraphAlignment.Center
                        Case Controls.TextAlignment.Right
                            m_Document.Application.InnerApplication.Selection.Paragraphs.Alignment = Range.sParagraphs.ParagraphAlignment.Right
                    End Select
                Next
            End Sub
            ''' <summary>
            ''' Autosize and background run outside the Try, so their errors reach the caller.
            ''' Errors in the style step are only traced. A BGColorRGB of 0 means no background
            ''' change. The None style applies nothing, and any unlisted style falls back to
            ''' Standard.
            ''' </summary>
            Public Sub FormatTable(ByVal WTB As Table, Optional ByVal Style As AutoFormatStyle = AutoFormatStyle.Standard, Optional ByVal Autosize As Boolean = True, Optional ByVal BGColorRGB As Integer = 0, Optional ByVal MaxRows As Integer = 0, Optional ByVal OriginRowsCount As Integer = 0)
                If Autosize Then WTB.Autosize() Else WTB.InnerTable.AllowAutoFit = False
                If BGColorRGB <> 0 Then WTB.SetBackgroundColor(BGColorRGB)
                Try
                    Select Case Style

                        Case AutoFormatStyle.NoBorder
                            AutoFormatNoBorder(WTB.InnerTable, MaxRows, OriginRowsCount)
                        Case AutoFormatStyle.Catalog
                            AutoFormatCatalog(WTB.InnerTable, MaxRows, OriginRowsCount)
                        Case AutoFormatStyle.CatalogVertical

                            AutoFormatCatalogVertical(WTB.InnerTable, MaxRows, OriginRowsCount)
                        Case AutoFormatStyle.Catalog2

                            AutoFormatCatalog2(WTB.InnerTable, MaxRows, OriginRowsCount)
                        Case AutoFormatStyle.CatalogVertical2
                            AutoFormatCatalogVertical2(WTB.InnerTable, MaxRows, OriginRowsCount)
                        Case AutoFormatStyle.None

                        Case Else
                            AutoFormatStandard(WTB.InnerTable, MaxRows, OriginRowsCount)

                    End Select
                Catch ex As Exception
                    m_Document.Application.Portal.Trace.BW2Trace(ex, Me)
                End Try

            End Sub

            ''' <summary>
            ''' Sets tight cell padding with no spacing, applies the no-border format, then sets
            ''' every column to left-aligned Arial 8. All columns except the first are bold.
            ''' </summary>
            Private Sub AutoFormatCatalogVertical2(ByVal WTB As Object, ByVal MaxRows As Integer, ByVal OriginRowsCount As Integer)
                With WTB
                    .TopPadding = 1
                    .BottomPadding = 1
                    .LeftPadding = 0
                    .RightPadding = 0
                    .Spacing = 0
                End With
                AutoFormatNoBorder(WTB, MaxRows, OriginRowsCount)
                For i As Integer = 1 To WTB.Columns.Count
                    ' Formatting goes through the Word selection, so this replaces whatever the
                    ' user had selected.
                    WTB.Columns.Item(i).Select()
                    With m_WordDoc.application.Selection
                        .ParagraphFormat.Alignment = WdParagraphAlignment.wdAlignParagraphLeft
                        With .Font
                            .Name = "Arial"
                            .Size = 8
                            ' CInt(True) is -1 in VB, which Word accepts as true for Bold, while
                            ' the first column gets 0.
                            .Bold = CInt(i > 1)
                        End With
                    End With
                Next
            End Sub
        End Class
    End Class
End Namespace
