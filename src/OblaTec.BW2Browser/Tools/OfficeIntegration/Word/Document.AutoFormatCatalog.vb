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
                ' Word border indexes: -1 top, -2 left, -3 bottom, -4 right, -5 inside horizontal,
                ' -6 inside vertical, -7/-8 diagonals. Only the bottom edge keeps a line.
                tableBorder.Item(-2).LineStyle = 0
                tableBorder.Item(-4).LineStyle = 0
                tableBorder.Item(-1).LineStyle = 0
                With tableBorder.Item(-3)
                    .LineStyle = 1
                    .LineWidth = 4
                    .Color = -16777216 'wdColorAutomatic
                End With
                tableBorder.Item(-5).LineStyle = 0
                tableBorder.Item(-6).LineStyle = 0
                tableBorder.Item(-7).LineStyle = 0
                tableBorder.Item(-8).LineStyle = 0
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
                            objSel.ParagraphFormat.Alignment = 0
                        Else
                            objSel.ParagraphFormat.Alignment = 1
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
                        rg.Cells.VerticalAlignment = 1 'wdAlignVerticalCenter

                        With rg.Font
                            'Sets the font of the next row
                            .Name = "Arial"
                            .Size = 8
                            .Bold = 0
                        End With

                        ' Rows 3, 5, 7… are grey; rows 1 and 2 and every even row stay white.
                        If CurrentRow Mod 2 = 1 AndAlso CurrentRow > 2 Then
                            'every odd row after the second row
                            rg.Shading.BackgroundPatternColor = 13421772 'LIGHTGREY
                        Else
                            'all other rows
                            rg.Shading.BackgroundPatternColor = 16777215 'WHITE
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
                        .VerticalAlignment = 0 'wdAlignVerticalTop
                        'Format borders
                        With .Borders
                            ' The inside horizontal border (-5) is not reset here.
                            .Item(-2).LineStyle = 0 'wdLineStyleNone
                            .Item(-4).LineStyle = 0
                            .Item(-1).LineStyle = 0
                            With .Item(-3)
                                .LineStyle = 1 'wdLineStyleSingle
                                .LineWidth = 4 'wdLineWidth050pt
                                .Color = -16777216 'wdColorAutomatic
                            End With
                            .Item(-6).LineStyle = 0
                            .Item(-7).LineStyle = 0
                            .Item(-8).LineStyle = 0
                            .Shadow = False
                        End With
                    End With
                End With

            End Sub

#End Region

        End Class

    End Class

End Namespace
