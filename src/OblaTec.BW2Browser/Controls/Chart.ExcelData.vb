Imports OblaTec.BW2Browser.Tools.OfficeIntegration

Namespace Controls

    Partial Public Class Chart

        ''' <summary>
        ''' Writes the values of every available serie to Sheet: one block per serie, the X
        ''' captions in the first row of the block and one row per data row, headed by its legend
        ''' caption. With SwitchAxis rows and columns are exchanged. When the series do not share
        ''' one renderer (SameRenderer False) every block gets its own caption row, so each serie
        ''' can be bound on its own; otherwise only the first block writes the X captions.
        ''' </summary>
        Private Sub ExcelSetData(ByVal Sheet As Excel.Workbook.Sheet, ByVal SameRenderer As Boolean, ByVal SwitchAxis As Boolean)
            Dim Row As Integer = 1
            Dim FirstBlock As Boolean = True
            For s As Integer = 0 To Series.Count - 1
                Dim Serie As ChartSeries.Serie = Series.Item(s)
                If Not IsAvailable(Serie) Then Continue For

                If FirstBlock OrElse Not SameRenderer Then
                    For x As Integer = 0 To Serie.m_X.Count - 1
                        SetCell(Sheet, Row, x + 2, Serie.m_X(x).m_FormattedValue, SwitchAxis)
                    Next
                    Row += 1
                End If
                FirstBlock = False

                For r As Integer = 0 To Serie.m_Datarows.Count - 1
                    Dim DataRow As ChartSeries.Serie.DataRows.DataRow = Serie.m_Datarows.Item(r)
                    Dim Caption As String = DataRow.m_LegendCaption
                    If Caption = "" Then Caption = Serie.m_Legend.GetCaption
                    SetCell(Sheet, Row, 1, Caption, SwitchAxis)
                    For x As Integer = 0 To Serie.m_X.Count - 1
                        Dim v As Decimal = DataRow.Value(Serie.m_X(x).m_Value)
                        SetCell(Sheet, Row, x + 2, v.ToString(Globalization.CultureInfo.InvariantCulture), SwitchAxis)
                    Next
                    Row += 1
                Next
            Next
        End Sub

        Private Shared Sub SetCell(ByVal Sheet As Excel.Workbook.Sheet, ByVal Row As Integer, ByVal Column As Integer, ByVal Value As String, ByVal SwitchAxis As Boolean)
            If SwitchAxis Then
                Sheet.Value(Column, Row) = Value
            Else
                Sheet.Value(Row, Column) = Value
            End If
        End Sub

    End Class

End Namespace
