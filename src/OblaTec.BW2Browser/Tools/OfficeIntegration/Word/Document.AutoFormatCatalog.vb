Imports System.Runtime.InteropServices
Imports System.Web
Imports OblaTec.BW2Global.Database.Projects
Imports OblaTec.BW2Browser.Tools.OfficeIntegration.Word
Imports Nortavex.Shared
Imports Microsoft.VisualBasic.FileIO
Imports OblaTec.BW2Browser.Tools.Reporting


Namespace Tools.OfficeIntegration.Word

    Partial Public Class Document

        Partial Public Class WTables

            Implements IDisposable

#Region " Private variables "

#End Region

#Region " PRIVATE METHODS "


            ''' <summary>
            ''' Applies the print layout to a catalogue table: tight padding, only a bottom rule,
            ''' Arial 8, column-group alignment, alternate-row shading and a bold header row.
            ''' OriginRowsCount of 0 means the table's own row count is used.
            ''' </summary>
            Private Sub AutoFormatCatalog(ByVal WTB As Object, ByVal MaxRows As Integer, ByVal OriginRowsCount As Integer)

                'Padding
                With WTB
                    .TopPadding = 1
                    .BottomPadding = 1
                    .LeftPadding = 0
                    .RightPadding = 0
                    .Spacing = 0
                End With

                Dim tableBorder As Object
                tableBorder = WTB.Borders
                ' Only the bottom edge keeps a line.
                tableBorder.Item(WdBorderType.wdBorderLeft).LineStyle = WdLineStyle.wdLineStyleNone
                tableBorder.Item(WdBorderType.wdBorderRight).LineStyle = WdLineStyle.wdLineStyleNone
                tableBorder.Item(WdBorderType.wdBorderTop).LineStyle = WdLineStyle.wdLineStyleNone
                With tableBorder.Item(WdBorderType.wdBorderBottom)
                    .LineStyle = WdLineStyle.wdLineStyleSingle
                    .LineWidth = WdLineWidth.wdLineWidth050pt
                    .Color = WdColor.wdColorAutomatic
                End With
                tableBorder.Item(WdBorderType.wdBorderHorizontal).LineStyle = WdLineStyle.wdLineStyleNone
                tableBorder.Item(WdBorderType.wdBorderVertical).LineStyle = WdLineStyle.wdLineStyleNone
                tableBorder.Item(WdBorderType.wdBorderDiagonalDown).LineStyle = WdLineStyle.wdLineStyleNone
                tableBorder.Item(WdBorderType.wdBorderDiagonalUp).LineStyle = WdLineStyle.wdLineStyleNone
                tableBorder.Shadow = False

                Dim RowsCount As Integer

                ' A nonzero OriginRowsCount overrides the live row count when choosing the column
                ' factor.
                If OriginRowsCount = 0 Then 'Actual rows count
                    'Obtain exact rows count
                    RowsCount = WTB.rows.count
                Else
                    'Take rows count from the origin table
                    RowsCount = OriginRowsCount
                End If

                'Here we have to define if the table will contain more than MaxRows
                'If yes, we have to auto-format in 2 or 3 columns
                Dim factor As Integer = GetColumnsFactor(RowsCount, MaxRows)
                ' Integer division gives columns per group, e.g. 9 columns with factor 3 gives 3.
                Dim ColMaxRows As Integer = WTB.columns.count \ factor 'Start condition 3 columns (can be 1 or 2...)
                'This part of code will determine how the count of columns and rows for those columns will be
                Dim CurrentCol As Integer = 1
                Dim CurrentRowMarker As Integer = 0
                Dim CurrentRow As Integer = 1

                With WTB
                    For Each col In .Columns
                        ' Formatting goes through the application Selection, so each column must
                        ' be selected first; this moves the user's selection.
                        Call col.Select()
                        Dim objSel As Object = m_WordDoc.application.Selection

                        ' CurrentRow counts columns in this loop, so only the first column gets
                        ' the indent.
                        If CurrentRow = 1 Then 'Only for the first row of each column
                            objSel.ParagraphFormat.LeftIndent = objSel.Application.CentimetersToPoints(0.05)
                        End If

                        ' In each group of ColMaxRows columns the first two are left-aligned and
                        ' the rest centred, e.g. with 4 per group columns 1-2 and 5-6 are left,
                        ' 3-4 and 7-8 centred.
                        If CurrentRow < CurrentRowMarker + 3 Then
                            objSel.ParagraphFormat.Alignment = WdParagraphAlignment.wdAlignParagraphLeft
                        Else
                            objSel.ParagraphFormat.Alignment = WdParagraphAlignment.wdAlignParagraphCenter
                        End If

                        'Cols
                        If CurrentCol >= ColMaxRows Then
                            'for the 2nd or 3rd column break
                            CurrentCol = 1
                            CurrentRowMarker = CurrentRowMarker + ColMaxRows
                        Else
                            CurrentCol = CurrentCol + 1
                        End If
                        objSel = Nothing
                        CurrentRow = CurrentRow + 1

                    Next

                    'Rows
                    CurrentRow = 1 'counter
                    For Each row In .Rows
                        'Takes the next row and sets vertical alignment to center
                        Dim rg As Object = row.Range
                        ' This also sets the header's font, which is overridden after the loop.
                        rg.Cells.VerticalAlignment = WdCellVerticalAlignment.wdCellAlignVerticalCenter

                        With rg.Font
                            'Sets the font of the next row
                            .Name = "Arial"
                            .Size = 8
                            .Bold = 0
                        End With

                        ' Rows 3, 5, 7… are grey; rows 1 and 2 and every even row stay white.
                        If CurrentRow Mod 2 = 1 AndAlso CurrentRow > 2 Then
                            'every odd row after the second row
                            rg.Shading.BackgroundPatternColor = WdColor.wdColorGray20
                        Else
                            'all other rows
                            rg.Shading.BackgroundPatternColor = WdColor.wdColorWhite
                        End If

                        CurrentRow = CurrentRow + 1
                        rg = Nothing

                    Next

                End With

                'Selects the first line of the table
                With WTB.Rows.Item(1).Range
                    With .Font
                        .Name = "Arial"
                        .Size = 8
                        ' -1 is Word's True.
                        .Bold = -1
                    End With

                    .ParagraphFormat.SpaceBefore = 2

                    With .Cells
                        .VerticalAlignment = WdCellVerticalAlignment.wdCellAlignVerticalTop
                        'Format borders
                        With .Borders
                            ' The inside horizontal border is not reset here.
                            .Item(WdBorderType.wdBorderLeft).LineStyle = WdLineStyle.wdLineStyleNone
                            .Item(WdBorderType.wdBorderRight).LineStyle = WdLineStyle.wdLineStyleNone
                            .Item(WdBorderType.wdBorderTop).LineStyle = WdLineStyle.wdLineStyleNone
                            With .Item(WdBorderType.wdBorderBottom)
                                .LineStyle = WdLineStyle.wdLineStyleSingle
                                .LineWidth = WdLineWidth.wdLineWidth050pt
                                .Color = WdColor.wdColorAutomatic
                            End With
                            .Item(WdBorderType.wdBorderVertical).LineStyle = WdLineStyle.wdLineStyleNone
                            .Item(WdBorderType.wdBorderDiagonalDown).LineStyle = WdLineStyle.wdLineStyleNone
                            .Item(WdBorderType.wdBorderDiagonalUp).LineStyle = WdLineStyle.wdLineStyleNone
                            .Shadow = False
                        End With
                    End With
                End With

            End Sub

#End Region

        End Class

    End Class

End Namespace
