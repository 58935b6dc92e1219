' Applies a fixed bordered catalogue look to a Word table reached through late-bound COM objects.
' Borders and padding are set on the whole table first. The body cells are then scanned to decide,
' per column, between left and right alignment. Column fonts, indents and alignment follow, then
' the header row's spacing, centering and heavy bottom rule, and finally per-row vertical
' alignment.
Namespace Tools.OfficeIntegration.Word
Partial Public Class Document

    Partial Public Class WTables
        Implements IDisposable

        ''' <summary>
        ''' WTB is a Word Table used late-bound. Formatting is applied through
        ''' m_WordDoc.application.Selection after each Select call, so WTB must belong to m_WordDoc,
        ''' and the user's selection is moved as a side effect.
        ''' </summary>
        Private Sub AutoFormatCatalog2(ByVal WTB As Object, ByVal MaxRows As Integer, ByVal OriginRowsCount As Integer)
            Dim alignedColumns As Hashtable
            Dim currentRowsCount, ColumnsFactor, ColumnsCount, rowCount, columnCount As Integer
            With WTB
                .TopPadding = 1
                .BottomPadding = 1
                .LeftPadding = 0
                .RightPadding = 0
                .Spacing = 0
            End With
            ' All six outer and inner border types get the same thin single automatic-colour line,
            ' so every cell is boxed.
            With WTB.Borders
                With .Item(WdBorderType.wdBorderLeft)
                    .LineStyle = WdLineStyle.wdLineStyleSingle
                    .LineWidth = WdLineWidth.wdLineWidth050pt
                    .Color = WdColor.wdColorAutomatic
                End With
                With .Item(WdBorderType.wdBorderRight)
                    .LineStyle = WdLineStyle.wdLineStyleSingle
                    .LineWidth = WdLineWidth.wdLineWidth050pt
                    .Color = WdColor.wdColorAutomatic
                End With
                With .Item(WdBorderType.wdBorderTop)
                    .LineStyle = WdLineStyle.wdLineStyleSingle
                    .LineWidth = WdLineWidth.wdLineWidth050pt
                    .Color = WdColor.wdColorAutomatic
                End With
                With .Item(WdBorderType.wdBorderBottom)
                    .LineStyle = WdLineStyle.wdLineStyleSingle
                    .LineWidth = WdLineWidth.wdLineWidth050pt
                    .Color = WdColor.wdColorAutomatic
                End With
                With .Item(WdBorderType.wdBorderHorizontal)
                    .LineStyle = WdLineStyle.wdLineStyleSingle
                    .LineWidth = WdLineWidth.wdLineWidth050pt
                    .Color = WdColor.wdColorAutomatic
                End With
                With .Item(WdBorderType.wdBorderVertical)
                    .LineStyle = WdLineStyle.wdLineStyleSingle
                    .LineWidth = WdLineWidth.wdLineWidth050pt
                    .Color = WdColor.wdColorAutomatic
                End With
                .Item(WdBorderType.wdBorderDiagonalDown).LineStyle = WdLineStyle.wdLineStyleNone
                .Item(WdBorderType.wdBorderDiagonalUp).LineStyle = WdLineStyle.wdLineStyleNone
                .Shadow = False
            End With
            ' Maps a column index to True for left alignment (text) or False for right alignment
            ' (numeric). Columns with no usable body cell never get a key.
            alignedColumns = New Hashtable
            For Each c As Object In WTB.Range.Cells
                ' Row 1 is skipped so header text does not decide a column's alignment.
                If c.RowIndex > 1 Then
                    Dim TextLength As String = c.range.text
                    ' A Word cell's range text ends with the two-character end-of-cell marker.
                    ' Cells holding only that marker are ignored.
                    If (TextLength <> "") AndAlso (TextLength.Length > 2) Then
                        ' Later rows overwrite earlier ones, so the last non-empty cell in a
                        ' column decides. For example, a column whose last cell holds "12.5" maps
                        ' to False and is right-aligned, while "Total" maps to True.
                        If IsNumeric(TextLength.Substring(0, TextLength.Length - 2)) Then
                            alignedColumns.Item(c.ColumnIndex) = False
                        Else
                            alignedColumns.Item(c.ColumnIndex) = True
                        End If
                    End If
                End If
            Next
            currentRowsCount = OriginRowsCount
            ' An OriginRowsCount of zero means the table's current row count is used instead.
            If currentRowsCount = 0 Then currentRowsCount = WTB.rows.count
            ColumnsFactor = GetColumnsFactor(currentRowsCount, MaxRows)
            ColumnsCount = WTB.columns.count \ ColumnsFactor
            rowCount = 1
            columnCount = 0
            For Each col As Object In WTB.Columns
                col.Select()
                With m_WordDoc.application.Selection
                    .ParagraphFormat.LeftIndent = .Application.CentimetersToPoints(0.2)
                    .ParagraphFormat.RightIndent = .Application.CentimetersToPoints(0.2)
                    With .Font
                        .Name = "Arial"
                        .Size = 8
                        ' Only the first column is bold. CInt of a VB Boolean gives -1 for True
                        ' and 0 for False, which Word accepts as on and off.
                        .Bold = CInt(col.Index = 1)
                    End With
                    ' Columns missing from the map fall back to left alignment.
                    If alignedColumns.ContainsKey(col.Index) Then
                        If alignedColumns.Item(col.Index) Then
                            .ParagraphFormat.Alignment = WdParagraphAlignment.wdAlignParagraphLeft
                        Else
                            .ParagraphFormat.Alignment = WdParagraphAlignment.wdAlignParagraphRight
                        End If
                    Else
                        .ParagraphFormat.Alignment = WdParagraphAlignment.wdAlignParagraphLeft
                    End If
                    If rowCount >= ColumnsCount Then
                        rowCount = 1
                        columnCount += ColumnsCount
                    Else
                        rowCount += 1
                    End If
                End With
            Next
            With WTB.Rows.Item(1).Range
                .ParagraphFormat.SpaceBefore = 2
                ' Header cells over numeric (right-aligned) columns are centered. Header cells
                ' over text columns keep the left alignment set above.
                For j As Integer = 1 To .Columns.Count
                    WTB.Cell(1, j).Select()
                    With m_WordDoc.application.Selection
                        If alignedColumns.ContainsKey(j) AndAlso Not CBool(alignedColumns.Item(j)) Then
                            .ParagraphFormat.Alignment = WdParagraphAlignment.wdAlignParagraphCenter
                        End If
                    End With
                Next
                With .Cells
                    .VerticalAlignment = WdCellVerticalAlignment.wdCellAlignVerticalTop
                    ' A 1.5 pt rule under the header replaces the 0.5 pt inner border there.
                    With .Borders.Item(WdBorderType.wdBorderBottom)
                        .LineStyle = WdLineStyle.wdLineStyleSingle
                        .LineWidth = WdLineWidth.wdLineWidth150pt
                        .Color = WdColor.wdColorAutomatic
                    End With
                End With
            End With
            ' Vertical centering is applied to the cells of each row in the table.
            For Each row As Object In WTB.Rows
                row.Range.Cells.VerticalAlignment = WdCellVerticalAlignment.wdCellAlignVerticalCenter
            Next
        End Sub

    End Class

End Class
End Namespace
