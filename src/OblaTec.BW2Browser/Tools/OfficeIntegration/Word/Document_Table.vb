' Formats Word tables through late-bound COM objects and wraps a single table for merging,
' selecting, splitting and row insertion. The two AutoFormat routines act on a raw Word table
' object: one gives an underlined bold header with banded body rows, the other removes every
' border. Table keeps the Application wrapper and the raw table together; its selection methods
' drive the application's shared Selection, so they move the current selection in the document and
' each call builds on where the previous one left it. Row and column counts are read from the
' table on every call, so bounds checks reflect merges and inserts already made.
Imports OblaTec.BW2Browser.Tools.OfficeIntegration.Word.Document

Namespace Tools.OfficeIntegration.Word
    Partial Class Document
        Partial Public Class WTables
            Implements IDisposable

            ''' <summary>
            ''' WTB is late bound, so every property below is resolved at run time and a non-table
            ''' object fails only when a member is reached. MaxRows and OriginRowsCount are not read
            ''' here.
            ''' </summary>
            Private Sub AutoFormatStandard(ByVal WTB As Object, ByVal MaxRows As Integer, ByVal OriginRowsCount As Integer)
                With WTB
                    .TopPadding = 1
                    .BottomPadding = 1
                    .LeftPadding = 1
                    .RightPadding = 0
                    .Spacing = 0
                End With

                ' Table-level borders: only a thin bottom rule stays, so the table ends in a
                ' single line with no outer box or inner grid.
                With WTB.Borders
                    .Item(WdBorderType.wdBorderLeft).LineStyle = WdLineStyle.wdLineStyleNone
                    .Item(WdBorderType.wdBorderRight).LineStyle = WdLineStyle.wdLineStyleNone
                    .Item(WdBorderType.wdBorderTop).LineStyle = WdLineStyle.wdLineStyleNone
                    With .Item(WdBorderType.wdBorderBottom)
                        .LineStyle = WdLineStyle.wdLineStyleSingle
                        .LineWidth = WdLineWidth.wdLineWidth050pt
                        .Color = WdColor.wdColorAutomatic
                    End With
                    .Item(WdBorderType.wdBorderHorizontal).LineStyle = WdLineStyle.wdLineStyleNone
                    .Item(WdBorderType.wdBorderVertical).LineStyle = WdLineStyle.wdLineStyleNone
                    .Item(WdBorderType.wdBorderDiagonalDown).LineStyle = WdLineStyle.wdLineStyleNone
                    .Item(WdBorderType.wdBorderDiagonalUp).LineStyle = WdLineStyle.wdLineStyleNone
                    .Shadow = False
                End With

                ' Row 1 is treated as the header; Word's COM booleans use -1 for True, hence Bold
                ' = -1.
                With WTB.Rows.Item(1).Range
                    .Cells.VerticalAlignment = WdCellVerticalAlignment.wdCellAlignVerticalTop
                    .Font.Bold = -1
                    .ParagraphFormat.SpaceBefore = 2
                    ' The header cells get their own thin bottom rule, which separates the header
                    ' from the body even though the table's horizontal inner borders are off.
                    With .Cells
                        .Borders.Item(WdBorderType.wdBorderLeft).LineStyle = WdLineStyle.wdLineStyleNone
                        .Borders.Item(WdBorderType.wdBorderRight).LineStyle = WdLineStyle.wdLineStyleNone
                        .Borders.Item(WdBorderType.wdBorderTop).LineStyle = WdLineStyle.wdLineStyleNone
                        With .Borders.Item(WdBorderType.wdBorderBottom)
                            .LineStyle = WdLineStyle.wdLineStyleSingle
                            .LineWidth = WdLineWidth.wdLineWidth050pt
                            .Color = WdColor.wdColorAutomatic
                        End With
                        .Borders.Item(WdBorderType.wdBorderVertical).LineStyle = WdLineStyle.wdLineStyleNone
                        .Borders.Item(WdBorderType.wdBorderDiagonalDown).LineStyle = WdLineStyle.wdLineStyleNone
                        .Borders.Item(WdBorderType.wdBorderDiagonalUp).LineStyle = WdLineStyle.wdLineStyleNone
                        .Borders.Shadow = False
                    End With
                End With

                ' Body rows are banded by index: rows 3, 5, 7 get gray shading and rows 2, 4, 6
                ' white, so the row right under the header is always white. A one-row table skips
                ' the loop.
                For i As Integer = 2 To WTB.Rows.Count
                    With WTB.Rows.Item(i).Range
                        .Cells.VerticalAlignment = WdCellVerticalAlignment.wdCellAlignVerticalTop
                        .Font.Bold = 0
                        If i Mod 2 = 1 AndAlso i > 2 Then
                            .Shading.BackgroundPatternColor = WdColor.wdColorGray20
                        Else
                            .Shading.BackgroundPatternColor = WdColor.wdColorWhite
                        End If
                    End With
                Next
            End Sub
            ''' <summary>
            ''' Clears the outer, inner and diagonal borders and the shadow; padding, fonts and
            ''' shading are left as they are.
            ''' </summary>
            Private Sub AutoFormatNoBorder(ByVal WTB As Object, ByVal MaxRows As Integer, ByVal OriginRowsCount As Integer)
                With WTB.Borders
                    .Item(WdBorderType.wdBorderLeft).LineStyle = WdLineStyle.wdLineStyleNone
                    .Item(WdBorderType.wdBorderRight).LineStyle = WdLineStyle.wdLineStyleNone
                    .Item(WdBorderType.wdBorderTop).LineStyle = WdLineStyle.wdLineStyleNone
                    .Item(WdBorderType.wdBorderBottom).LineStyle = WdLineStyle.wdLineStyleNone
                    .Item(WdBorderType.wdBorderHorizontal).LineStyle = WdLineStyle.wdLineStyleNone
                    .Item(WdBorderType.wdBorderVertical).LineStyle = WdLineStyle.wdLineStyleNone
                    .Item(WdBorderType.wdBorderDiagonalDown).LineStyle = WdLineStyle.wdLineStyleNone
                    .Item(WdBorderType.wdBorderDiagonalUp).LineStyle = WdLineStyle.wdLineStyleNone
                    .Shadow = False
                End With
            End Sub

            Partial Public Class Table
                Implements IDisposable


                ''' <summary>
                ''' Holds the application wrapper, whose Selection the selection methods use, and
                ''' the raw Word table that all other members address.
                ''' </summary>
                Public Sub New(ByVal Application As Application, ByVal Table As Object)
                    m_App = Application
                    m_InnerTable = Table
                End Sub
                ''' <summary>
                ''' Only drops the two references; errors during the release are ignored so disposal
                ''' cannot throw.
                ''' </summary>
                Public Sub Dispose() Implements IDisposable.Dispose
                    On Error Resume Next
                    m_InnerTable = Nothing
                    m_App = Nothing
                End Sub
                Public ReadOnly Property InnerTable As Object
                    Get
                        Return m_InnerTable
                    End Get
                End Property
                ''' <summary>
                ''' Splits the cells covered by the given range into RowsCount by ColumnsCount
                ''' pieces, passing False so existing content is not merged before the split.
                ''' </summary>
                Friend Sub SplitCells(ByVal r As Range, ByVal RowsCount As Integer, ByVal ColumnsCount As Integer)
                    r.InnerRange.Cells.Split(RowsCount, ColumnsCount, False)
                End Sub

                ''' <summary>
                ''' Nothing happens unless FromColumn &lt; ToColumn and all indexes are in range;
                ''' invalid input returns silently. With MergeRows the roles swap: Row is used as
                ''' the column index and FromColumn/ToColumn as row indexes, which is why the bounds
                ''' checks swap RowsCount and ColumnsCount.
                ''' </summary>
                Public Sub MergeCells(ByVal Row As Integer, ByVal FromColumn As Integer, ByVal ToColumn As Integer, Optional ByVal MergeRows As Boolean = False)
                    If FromColumn < ToColumn Then
                        If MergeRows = True Then
                            If Row < 1 Then
                                Return
                            Else
                                If Row > ColumnsCount() Then
                                    Return
                                End If
                            End If
                        Else
                            If Row < 1 OrElse Row > RowsCount() Then
                                Return
                            End If
                        End If
                        If MergeRows = True Then
                            If FromColumn < 1 OrElse FromColumn > RowsCount() OrElse ToColumn < 1 Then
                                Return
                            Else
                                If ToColumn > RowsCount() Then
                                    Return
                                End If
                            End If
                        Else
                            If FromColumn < 1 OrElse FromColumn > ColumnsCount() OrElse ToColumn < 1 OrElse ToColumn > ColumnsCount() Then
                                Return
                            End If
                        End If

                        ' In the horizontal case the same neighbour index FromColumn + 1 is merged
                        ' each pass, because after a merge the next cell slides into that
                        ' position. Example: merging columns 2 to 4 in row 1 runs twice, joining
                        ' cell 2 with old cell 3, then with old cell 4.
                        For i As Integer = FromColumn + 1 To ToColumn
                            If MergeRows = True Then
                                m_InnerTable.Cell(FromColumn, Row).Merge(m_InnerTable.Cell(i, Row))
                            Else
                                m_InnerTable.Cell(Row, FromColumn).Merge(m_InnerTable.Cell(Row, FromColumn + 1))
                            End If
                        Next
                    End If
                End Sub

                ''' <summary>
                ''' Selects the first column and then extends the selection to the right by ToColumn
                ''' - FromColumn steps; no bounds checks are made.
                ''' </summary>
                Public Sub SelectColumns(ByVal FromColumn As Integer, ByVal ToColumn As Integer)
                    m_InnerTable.Columns(FromColumn).Select()
                    m_App.InnerApplication.Selection.MoveRight(1, ToColumn - FromColumn, True)
                End Sub
                ''' <summary>
                ''' Does nothing if the start lies outside the table; the end indexes are clamped
                ''' instead. Example: on a 4 by 3 table, SelectCells(2, 9, 1, 5) clamps to row 4 and
                ''' column 3, then extends right by 2 and down by 2 from cell (2, 1).
                ''' </summary>
                Public Sub SelectCells(ByVal RowStart As Integer, ByVal RowEnd As Integer, ByVal ColumnStart As Integer, ByVal ColumnEnd As Integer)
                    Dim r As Integer = RowsCount()
                    Dim c As Integer = ColumnsCount()
                    If RowStart <= r AndAlso ColumnStart <= c Then
                        If RowEnd > r Then RowEnd = r
                        If ColumnEnd > c Then ColumnEnd = c

                        m_InnerTable.Cell(RowStart, ColumnStart).Select()
                        ' Extend mode plus expanding to the whole cell makes the following moves
                        ' grow the selection from the start cell rather than move it.
                        m_App.InnerApplication.Selection.ExtendMode = True
                        m_App.InnerApplication.Selection.Expand(WdUnits.wdCell)

                        m_App.InnerApplication.Selection.MoveRight(1, ColumnEnd - ColumnStart, True)
                        m_App.InnerApplication.Selection.MoveDown(5, RowEnd - RowStart, True)
                    End If
                End Sub
                ''' <summary>
                ''' Selects the range first because InsertRowsBelow is called on the application's
                ''' Selection; the new rows go below the rows the range covers.
                ''' </summary>
                Public Sub InsertRowsBelow(ByVal r As Range, ByVal Count As Integer)
                    r.InnerRange.Select()
                    m_App.InnerApplication.Selection.InsertRowsBelow(Count)
                End Sub
                Public Function ColumnsCount() As Integer
                    Return m_InnerTable.Columns.Count
                End Function
                Public Function RowsCount() As Integer
                    Return m_InnerTable.rows.count
                End Function
            End Class

        End Class
    End Class
End Namespace
