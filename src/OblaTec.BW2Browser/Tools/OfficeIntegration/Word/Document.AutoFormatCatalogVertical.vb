' Applies a fixed catalogue style to a Word table passed as a late-bound object: tight cell
' padding, horizontal rules only, alternating column shading, a bold white Arial header row and
' plain Arial body rows. Column shading goes through the Word application's Selection, so each
' column is selected in turn and the user's selection is left on the last column. The header and
' body row formatting runs after the column loop, so the header shading overrides the column
' colours in row 1.
Imports OblaTec.BW2Browser.Tools.OfficeIntegration.Word.Entities

Namespace Tools.OfficeIntegration.Word
    Partial Public Class Document

        Partial Public Class WTables : Implements IDisposable

            ''' <summary>
            ''' WTB is typed as Object, so every member below is resolved at run time, and a
            ''' misspelt member fails only when its line runs.
            ''' </summary>
            Private Sub AutoFormatCatalogVertical(ByVal WTB As Object, ByVal MaxRows As Integer, ByVal OriginRowsCount As Integer)
                With WTB
                    .TopPadding = 1
                    .BottomPadding = 1
                    .LeftPadding = 1
                    .RightPadding = 0
                    .Spacing = 0
                End With

                With WTB.Borders
                    ' The left, right and top borders are removed.
                    .Item(WdBorderType.wdBorderLeft).LineStyle = WdLineStyle.wdLineStyleNone
                    .Item(WdBorderType.wdBorderRight).LineStyle = WdLineStyle.wdLineStyleNone
                    .Item(WdBorderType.wdBorderTop).LineStyle = WdLineStyle.wdLineStyleNone

                    ' The bottom border and the lines between rows get a half-point line in the
                    ' automatic colour.
                    With .Item(WdBorderType.wdBorderBottom)
                        ' Late binding is case-insensitive, so these lower-case member names reach
                        ' the same border properties as the lines below.
                        .linestyle = WdLineStyle.wdLineStyleSingle
                        .linewidth = WdLineWidth.wdLineWidth050pt
                        .color = WdColor.wdColorAutomatic
                    End With

                    With .Item(WdBorderType.wdBorderHorizontal)
                        .LineStyle = WdLineStyle.wdLineStyleSingle
                        .LineWidth = WdLineWidth.wdLineWidth050pt
                        .Color = WdColor.wdColorAutomatic
                    End With

                    .Item(WdBorderType.wdBorderVertical).LineStyle = WdLineStyle.wdLineStyleNone
                    .Item(WdBorderType.wdBorderDiagonalDown).LineStyle = WdLineStyle.wdLineStyleNone
                    .Item(WdBorderType.wdBorderDiagonalUp).LineStyle = WdLineStyle.wdLineStyleNone
                    .Shadow = False
                End With

                ' Word collections are 1-based, so C runs from 1 to the column count inclusive.
                For C As Integer = 1 To WTB.Columns.Count
                    ' Shading is applied through Selection rather than the column object, which is
                    ' why each column must be selected first.
                    WTB.Columns.Item(C).Select()
                    With m_WordDoc.application.Selection
                        .ParagraphFormat.Alignment = WdParagraphAlignment.wdAlignParagraphLeft
                        ' Even columns get grey, odd ones white; with five columns, 2 and 4 are
                        ' grey while 1, 3 and 5 are white.
                        If C Mod 2 = 0 AndAlso C > 1 Then
                            .Shading.BackgroundPatternColor = WdColor.wdColorGray20
                        Else
                            .Shading.BackgroundPatternColor = WdColor.wdColorWhite ' Couleur de fond de la table
                        End If
                    End With
                Next

                ' Configuration de la première ligne (entête)
                With WTB.Rows.Item(1).Range
                    .Cells.VerticalAlignment = WdCellVerticalAlignment.wdCellAlignVerticalTop
                    With .Font
                        .Name = "Arial"
                        .Size = 8
                        ' Word's object model takes -1 as True here, matching the 0 used for the
                        ' body rows.
                        .Bold = -1
                        .Color = WdColor.wdColorWhite
                    End With
                    .ParagraphFormat.SpaceBefore = 2
                    .Shading.BackgroundPatternColor = &HC0C0C ' Couleur de fond de l'entête
                End With

                ' Configuration des autres lignes
                For R As Integer = 2 To WTB.Rows.Count
                    ' Starts at row 2 to skip the header; a table with a single row never enters
                    ' this loop.
                    With WTB.Rows.Item(R).Range
                        ' Body rows keep their column shading and font colour, since only
                        ' alignment, font name, size and weight are set.
                        .Cells.VerticalAlignment = WdCellVerticalAlignment.wdCellAlignVerticalCenter
                        With .Font
                            .Name = "Arial"
                            .Size = 8
                            .Bold = 0
                        End With
                    End With
                Next
            End Sub

        End Class

    End Class

End Namespace
