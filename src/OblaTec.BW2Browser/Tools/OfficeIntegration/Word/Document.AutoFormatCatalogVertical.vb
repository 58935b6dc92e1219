Imports OblaTec.BW2Browser.Tools.OfficeIntegration.Word.Entities

Namespace Tools.OfficeIntegration.Word
    Partial Public Class Document

        Partial Public Class WTables : Implements IDisposable

            ''' <summary>
            ''' Formats a late-bound Word table. Column shading runs before the row settings so the
            ''' header's dark shading replaces the column colours in row 1.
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
                    ' Late binding gives no enums, so WdBorderType values are used: -2 left, -4
                    ' right, -1 top are removed.
                    .Item(-2).LineStyle = 0
                    .Item(-4).LineStyle = 0
                    .Item(-1).LineStyle = 0

                    ' -3 is the bottom border and -5 the lines between rows; width 4 is a
                    ' half-point line and the colour is automatic.
                    With .Item(-3)
                        .linestyle = 1
                        .linewidth = 4
                        .color = -16777216
                    End With

                    With .Item(-5)
                        .LineStyle = 1
                        .LineWidth = 4
                        .Color = -16777216
                    End With

                    .Item(-6).LineStyle = 0
                    .Item(-7).LineStyle = 0
                    .Item(-8).LineStyle = 0
                    .Shadow = False
                End With

                For C As Integer = 1 To WTB.Columns.Count
                    ' A Word column has no Range, so each column is selected and formatted through
                    ' the Selection.
                    WTB.Columns.Item(C).Select()
                    With m_WordDoc.application.Selection
                        .ParagraphFormat.Alignment = 0
                        ' Even columns get grey, odd ones white.
                        If C Mod 2 = 0 AndAlso C > 1 Then
                            .Shading.BackgroundPatternColor = &HCCCCCC
                        Else
                            .Shading.BackgroundPatternColor = &HFFFFFF ' Couleur de fond de la table
                        End If
                    End With
                Next

                ' Configuration de la première ligne (entête)
                With WTB.Rows.Item(1).Range
                    .Cells.VerticalAlignment = 0
                    With .Font
                        .Name = "Arial"
                        .Size = 8
                        ' Word takes -1 as True.
                        .Bold = -1
                        .Color = &HFFFFFF
                    End With
                    .ParagraphFormat.SpaceBefore = 2
                    .Shading.BackgroundPatternColor = &HC0C0C ' Couleur de fond de l'entête
                End With

                ' Configuration des autres lignes
                For R As Integer = 2 To WTB.Rows.Count
                    With WTB.Rows.Item(R).Range
                        .Cells.VerticalAlignment = 1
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
