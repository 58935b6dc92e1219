Imports System.Drawing.Drawing2D

Namespace Controls

    ''' <summary>
    ''' Draws one serie of a chart in the draw area: bars (side by side or stacked), lines, areas,
    ''' a pie or donut rings. Besides drawing, it stores per value the region that was filled, the
    ''' value text and the category name, which the chart uses for hit tests and tool tips.
    ''' </summary>
    Public Class ChartRenderer
        Implements IDisposable

        ''' <summary>
        ''' The kinds of rendering. The number is written to the layout, so values must not change.
        ''' </summary>
        Public Enum Type As Integer
            Bar = 0
            StackedBar = 1
            Line = 2
            Area = 3
            Pie = 4
            Donut = 5
            ''' <summary>
            ''' The numbers do not group the kinds: Draw sends Line, LineBroken, LineCurve and Area
            ''' to DrawLine by listing each one. Only LineCurve changes the stroke there, so
            ''' LineBroken is drawn the same way as Line.
            ''' </summary>
            LineBroken = 6
            LineCurve = 7
        End Enum

        ''' <summary>
        ''' Which renderer a serie uses; a serie starts with bars.
        ''' </summary>
        Public Class Hint
            Implements IDisposable

            ''' <summary>
            ''' The renderer is created at once, so Renderer is not Nothing before the first
            ''' SetRenderer call. After Dispose it stays Nothing until SetRenderer runs again.
            ''' </summary>
            Private m_Renderer As ChartRenderer = New ChartRenderer(Type.Bar)

            Friend ReadOnly Property Renderer As ChartRenderer
                Get
                    Return m_Renderer
                End Get
            End Property

            Friend Sub SetRenderer(ByVal RendererType As Type)
                ' Asking for the current type keeps the same renderer, with its sizes and stacked
                ' sums. Only a real change of type builds a fresh renderer, which starts again
                ' from the default counts of 1.
                If m_Renderer IsNot Nothing AndAlso m_Renderer.m_Type = RendererType Then Return
                ' The old renderer is disposed before it is replaced, which drops its stacked-bar
                ' sum arrays.
                If m_Renderer IsNot Nothing Then m_Renderer.Dispose()
                m_Renderer = New ChartRenderer(RendererType)
            End Sub

            Friend Sub Dispose() Implements IDisposable.Dispose
                If m_Renderer IsNot Nothing Then m_Renderer.Dispose()
                m_Renderer = Nothing
            End Sub
        End Class

        ''' <summary>
        ''' In the code shown, this is set only by the constructor. Hint changes the kind by
        ''' swapping the whole renderer, not by writing this field.
        ''' </summary>
        Friend m_Type As Type

        ''' <summary>
        ''' True for the renderers drawn against X and Y axes (everything but pie and donut).
        ''' </summary>
        Friend ReadOnly Property m_IsAxisRenderer As Boolean
            Get
                Return m_Type <> Type.Pie AndAlso m_Type <> Type.Donut
            End Get
        End Property

        ''' <summary>
        ''' True for the bar renderers, which place the X items in slots instead of on points.
        ''' </summary>
        Friend ReadOnly Property m_IsBarStyle As Boolean
            Get
                Return m_Type = Type.Bar OrElse m_Type = Type.StackedBar
            End Get
        End Property
        ''' <summary>
        ''' m_Pos and m_Size give the draw area in screen pixels. Bottom, the zero line and the pie
        ''' and donut centres are all worked out from them.
        ''' </summary>
        Friend m_Pos As Point
        Friend m_Size As Size
        ''' <summary>
        ''' With a count of 1 or less, every row of a Bar serie uses slot 0 and the rows are drawn
        ''' on top of each other.
        ''' </summary>
        Friend m_BarCount As Integer = 1
        ''' <summary>
        ''' This is both the step between row slots and the bar width. The drawn rectangle is one
        ''' pixel narrower, but never narrower than 1.
        ''' </summary>
        Friend m_BarWidth As Integer
        Friend m_DonutCount As Integer = 1
        ''' <summary>
        ''' m_DonutSize is the diameter of the outermost ring. m_DonutDataRowSize is the thickness
        ''' of each ring.
        ''' </summary>
        Friend m_DonutSize As Integer
        Friend m_DonutSpaceFromChartArea As Integer
        Friend m_DonutMiddleSpace As Integer
        Friend m_DonutDataRowSize As Integer
        ''' <summary>
        ''' Running sums per category of the positive and negative values drawn so far, so stacked
        ''' bars of later rows start where the earlier ones ended.
        ''' </summary>
        Friend m_SumPosYValue() As Decimal
        ''' <summary>
        ''' DrawBars checks only the bounds of the positive array before it indexes this one. Both
        ''' arrays must therefore have at least the same length.
        ''' </summary>
        Friend m_SumNegYValue() As Decimal

        Friend Sub New(ByVal RendererType As Type)
            m_Type = RendererType
        End Sub

        Friend Sub Dispose() Implements IDisposable.Dispose
            ' The renderer holds no GDI objects of its own, so releasing the two sum arrays is all
            ' that Dispose has to do.
            m_SumPosYValue = Nothing
            m_SumNegYValue = Nothing
        End Sub

        ''' <summary>
        ''' Draws one data row of the serie, or for donuts (row Nothing) the ring of category
        ''' XIndex over all rows.
        ''' </summary>
        Friend Sub Draw(ByVal Draw As Forms.Drawing, ByVal Serie As ChartSeries.Serie, ByVal Row As ChartSeries.Serie.DataRows.DataRow, ByVal XIndex As Integer)
            ' Case Else handles Bar and StackedBar, and also any number that is not listed above.
            Select Case m_Type
                Case Type.Pie
                    DrawPie(Draw, Serie, Row)
                Case Type.Donut
                    DrawDonut(Draw, Serie, XIndex)
                Case Type.Line, Type.LineBroken, Type.LineCurve, Type.Area
                    DrawLine(Draw, Serie, Row)
                Case Else
                    DrawBars(Draw, Serie, Row)
            End Select
        End Sub

        Private Function Bottom() As Integer
            Return m_Pos.Y + m_Size.Height
        End Function

        ''' <summary>
        ''' The screen y of a value: the zero line lies NullPointHeight above the bottom of the
        ''' area, and the value lies its scaled height above the zero line.
        ''' </summary>
        Private Function ValueY(ByVal Serie As ChartSeries.Serie, ByVal Value As Decimal) As Integer
            Dim y As ChartAxes.Axis.Y = Serie.AxesHint.m_Y
            ' With Bottom 300, NullPointHeight 20 and GetHeight 80, the result is 300 - 20 - (80 +
            ' 20) = 180. NullPointHeight is subtracted once in ZeroY and once more here.
            Return ZeroY(Serie) - (y.GetHeight(Value) + y.NullPointHeight)
        End Function

        Private Function ZeroY(ByVal Serie As ChartSeries.Serie) As Integer
            ' DrawLine also uses this as the baseline that an Area fill is closed down to.
            Return Bottom() - Serie.AxesHint.m_Y.NullPointHeight
        End Function

        Private Function FormatValue(ByVal Serie As ChartSeries.Serie, ByVal Value As Decimal) As String
            Dim format As String = Serie.AxesHint.m_Y.m_ValueFormat
            ' Both paths format with CurrentCulture, so the decimal and group separators follow
            ' the user's settings.
            If String.IsNullOrEmpty(format) Then Return Value.ToString(Globalization.CultureInfo.CurrentCulture)
            Return Value.ToString(format, Globalization.CultureInfo.CurrentCulture)
        End Function

        Private Sub DrawBars(ByVal Draw As Forms.Drawing, ByVal Serie As ChartSeries.Serie, ByVal Row As ChartSeries.Serie.DataRows.DataRow)
            If Row Is Nothing Then Return
            Dim g As Graphics = Draw.GetGraphics()
            ' For plain bars with several rows, each row moves right by Row.Index slots. For
            ' example, Index 2 with a bar width of 12 gives +24 px. Stacked bars share slot 0 and
            ' grow vertically instead.
            Dim slot As Integer = If(m_Type = Type.StackedBar OrElse m_BarCount <= 1, 0, Row.Index)
            Using brush As New SolidBrush(Row.m_FillColor), pen As New Pen(Color.FromArgb(Row.m_FillColor.A, ControlPaint.Dark(Row.m_FillColor)))
                For j As Integer = 0 To Serie.m_X.Count - 1
                    Dim node As Chart.Nodes.Node = Serie.m_X(j)
                    Dim value As Decimal = Row.Value(node.m_Value)
                    Dim x As Integer = m_Pos.X + Serie.AxesHint.m_X.GetXOffset(node.Key) + slot * m_BarWidth
                    Dim baseValue As Decimal = 0
                    ' Only stacked bars with allocated sums get a non-zero base; all other bars
                    ' start at the zero line. With earlier positive rows summing 30 and a value of
                    ' 20, the bar spans 30 to 50 and the sum becomes 50. Negative values stack on
                    ' their own sum, so -10 on -5 spans -5 to -15. The arrays are not cleared
                    ' here, so the order of the Draw calls decides the stacking.
                    If m_Type = Type.StackedBar AndAlso m_SumPosYValue IsNot Nothing AndAlso j <= m_SumPosYValue.GetUpperBound(0) Then
                        If value >= 0 Then
                            baseValue = m_SumPosYValue(j) : m_SumPosYValue(j) += value
                        Else
                            baseValue = m_SumNegYValue(j) : m_SumNegYValue(j) += value
                        End If
                    End If
                    Dim y1 As Integer = ValueY(Serie, baseValue)
                    Dim y2 As Integer = ValueY(Serie, baseValue + value)
                    ' Min and Abs keep the height positive when the bar lies below the zero line
                    ' (y2 greater than y1). A value of 0 gives a rectangle of height 0.
                    Dim rect As New Rectangle(x, Math.Min(y1, y2), Math.Max(1, m_BarWidth - 1), Math.Abs(y2 - y1))
                    g.FillRectangle(brush, rect)
                    g.DrawRectangle(pen, rect)
                    ' StoreValue takes ownership of the Region: it either keeps it or disposes it.
                    ' Bars have no path.
                    StoreValue(Row, j, New Region(rect), Nothing, value, node.Caption, Serie)
                Next
            End Using
        End Sub

        Private Sub DrawLine(ByVal Draw As Forms.Drawing, ByVal Serie As ChartSeries.Serie, ByVal Row As ChartSeries.Serie.DataRows.DataRow)
            ' The early return for an empty X list is needed, because the single-point case below
            ' reads points(0).
            If Row Is Nothing OrElse Serie.m_X.Count = 0 Then Return
            Dim g As Graphics = Draw.GetGraphics()
            Dim points(Serie.m_X.Count - 1) As Point
            For j As Integer = 0 To Serie.m_X.Count - 1
                Dim node As Chart.Nodes.Node = Serie.m_X(j)
                Dim value As Decimal = Row.Value(node.m_Value)
                points(j) = New Point(m_Pos.X + Serie.AxesHint.m_X.GetXOffset(node.Key), ValueY(Serie, value))
                ' This 7x7 square, centred on the point, is a hit area for tool tips. It is
                ' stored, not painted.
                Dim marker As New Rectangle(points(j).X - 3, points(j).Y - 3, 7, 7)
                ' The path goes to StoreValue, which keeps it or disposes it.
                Dim path As New GraphicsPath()
                path.AddEllipse(marker)
                StoreValue(Row, j, New Region(marker), path, value, node.Caption, Serie)
            Next
            ' The mode is restored at the end, so the shared Graphics keeps the caller's smoothing
            ' setting.
            Dim oldMode As SmoothingMode = g.SmoothingMode
            g.SmoothingMode = SmoothingMode.AntiAlias
            If m_Type = Type.Area AndAlso points.Length > 1 Then
                Dim zero As Integer = ZeroY(Serie)
                Dim polygon As New List(Of Point)(points)
                ' The polygon runs along the data points, then down to the zero line under the
                ' last point and back under the first.
                polygon.Add(New Point(points(points.Length - 1).X, zero))
                polygon.Add(New Point(points(0).X, zero))
                ' The transparency is clamped to 0 to 100 and scaled to an alpha value, so higher
                ' values are more opaque. For example, 40 gives CInt(255 * 40 / 100) = 102.
                Dim alpha As Integer = CInt(255 * Math.Max(0, Math.Min(100, Serie.TransparencyValue)) / 100)
                Using brush As New SolidBrush(Color.FromArgb(alpha, Row.m_FillColor))
                    g.FillPolygon(brush, polygon.ToArray())
                End Using
            End If
            Using pen As New Pen(Row.m_FillColor, Math.Max(1, Serie.LineSize))
                ' DrawLines and DrawCurve need at least two points. A single point is therefore
                ' drawn as a small 4x4 circle.
                If points.Length > 1 Then
                    If m_Type = Type.LineCurve Then
                        ' DrawCurve draws a smooth cardinal spline through the points. All other
                        ' line kinds draw straight segments.
                        g.DrawCurve(pen, points)
                    Else
                        g.DrawLines(pen, points)
                    End If
                Else
                    g.DrawEllipse(pen, points(0).X - 2, points(0).Y - 2, 4, 4)
                End If
            End Using
            g.SmoothingMode = oldMode
        End Sub

        ''' <summary>
        ''' A pie of the first data row: one slice per category, sized by its share of the sum of
        ''' the absolute values.
        ''' </summary>
        Private Sub DrawPie(ByVal Draw As Forms.Drawing, ByVal Serie As ChartSeries.Serie, ByVal Row As ChartSeries.Serie.DataRows.DataRow)
            If Row Is Nothing Then Return
            Dim total As Decimal = 0
            For j As Integer = 0 To Serie.m_X.Count - 1
                ' Absolute values are summed, so a negative value gets a slice of its size. The
                ' stored value text keeps the sign.
                total += Math.Abs(Row.Value(Serie.m_X(j).m_Value))
            Next
            ' A total of 0 would divide by zero below, so nothing is drawn and no regions are
            ' stored.
            If total = 0 Then Return
            ' This is a square that leaves a 10 px margin. For example, a 200x150 area gives a
            ' side of 140, placed at X+30, Y+5.
            Dim size As Integer = Math.Max(1, Math.Min(m_Size.Width, m_Size.Height) - 10)
            Dim rect As New Rectangle(m_Pos.X + (m_Size.Width - size) \ 2, m_Pos.Y + (m_Size.Height - size) \ 2, size, size)
            Dim g As Graphics = Draw.GetGraphics()
            Dim oldMode As SmoothingMode = g.SmoothingMode
            g.SmoothingMode = SmoothingMode.AntiAlias
            ' -90 degrees starts the first slice at twelve o'clock, and GDI+ angles run clockwise.
            Dim angle As Single = -90
            For j As Integer = 0 To Serie.m_X.Count - 1
                Dim node As Chart.Nodes.Node = Serie.m_X(j)
                Dim value As Decimal = Row.Value(node.m_Value)
                ' For values 10 and 30, the total is 40, so the sweeps are 90 and 270 degrees.
                Dim sweep As Single = CSng(360D * Math.Abs(value) / total)
                Dim path As New GraphicsPath()
                ' A zero value still gets a 0.01 degree figure, so the path and region are not
                ' empty. The angle still advances by the real sweep.
                path.AddPie(rect, angle, Math.Max(sweep, 0.01F))
                Using brush As New SolidBrush(SliceColor(Serie, j))
                    g.FillPath(brush, path)
                End Using
                ' The white outline separates neighbouring slices.
                g.DrawPath(Pens.White, path)
                StoreValue(Row, j, New Region(path), path, value, node.Caption, Serie)
                angle += sweep
            Next
            g.SmoothingMode = oldMode
        End Sub

        ''' <summary>
        ''' Ring XIndex of a donut: the rings lie inside one another from the outside in, each row
        ''' a segment sized by its share of the category's sum.
        ''' </summary>
        Private Sub DrawDonut(ByVal Draw As Forms.Drawing, ByVal Serie As ChartSeries.Serie, ByVal XIndex As Integer)
            If XIndex < 0 OrElse XIndex >= Serie.m_X.Count Then Return
            Dim node As Chart.Nodes.Node = Serie.m_X(XIndex)
            Dim rows As Integer = Serie.m_Datarows.Count()
            Dim total As Decimal = 0
            For k As Integer = 0 To rows - 1
                total += Math.Abs(Serie.m_Datarows(k).Value(node.m_Value))
            Next
            If total = 0 Then Return
            ' Each category index moves the ring inward by two thicknesses. With a size of 200 and
            ' a thickness of 20, index 0 spans diameters 200 to 160 and index 1 spans 160 to 120.
            Dim outer As Integer = m_DonutSize - 2 * XIndex * m_DonutDataRowSize
            ' When there are more categories than the size allows, the inner rings are skipped.
            If outer <= 0 Then Return
            ' An inner diameter of 0 makes the innermost ring a pie wedge.
            Dim inner As Integer = Math.Max(0, outer - 2 * m_DonutDataRowSize)
            Dim center As New Point(m_Pos.X + m_Size.Width \ 2, m_Pos.Y + m_Size.Height \ 2)
            Dim outerRect As New Rectangle(center.X - outer \ 2, center.Y - outer \ 2, outer, outer)
            Dim innerRect As New Rectangle(center.X - inner \ 2, center.Y - inner \ 2, inner, inner)
            Dim g As Graphics = Draw.GetGraphics()
            Dim oldMode As SmoothingMode = g.SmoothingMode
            g.SmoothingMode = SmoothingMode.AntiAlias
            Dim angle As Single = -90
            For k As Integer = 0 To rows - 1
                Dim row As ChartSeries.Serie.DataRows.DataRow = Serie.m_Datarows(k)
                Dim value As Decimal = row.Value(node.m_Value)
                Dim sweep As Single = CSng(360D * Math.Abs(value) / total)
                Dim path As New GraphicsPath()
                ' The outer arc runs forward and the inner arc runs backward, so CloseFigure
                ' outlines one ring segment.
                path.AddArc(outerRect, angle, Math.Max(sweep, 0.01F))
                If inner > 0 Then
                    path.AddArc(innerRect, angle + sweep, -Math.Max(sweep, 0.01F))
                Else
                    ' When there is no hole, a line to the centre turns the segment into a wedge.
                    path.AddLine(center, center)
                End If
                path.CloseFigure()
                Using brush As New SolidBrush(row.m_FillColor)
                    g.FillPath(brush, path)
                End Using
                g.DrawPath(Pens.White, path)
                ' Unlike StoreValue, regions here are kept on the category's entry and indexed by
                ' row. The row's legend caption is stored, not the category name.
                With Serie.m_XRegions(XIndex)
                    If k <= .m_DataMultipleRegions.GetUpperBound(0) Then
                        .m_DataMultipleRegions(k) = New Region(path)
                        .m_Values(k) = FormatValue(Serie, value)
                        .m_DataRowNames(k) = row.m_LegendCaption
                    End If
                End With
                ' The stored Region is built from the path, so the path is disposed here rather
                ' than kept.
                path.Dispose()
                angle += sweep
            Next
            g.SmoothingMode = oldMode
        End Sub

        Private Function SliceColor(ByVal Serie As ChartSeries.Serie, ByVal Index As Integer) As Color
            ' Colours repeat in a cycle. With 3 colours, index 4 uses colour 1. With no colours,
            ' every slice is gray.
            If Serie.m_Colors IsNot Nothing AndAlso Serie.m_Colors.Count > 0 Then Return Serie.m_Colors.Value(Index Mod Serie.m_Colors.Count)
            Return Color.Gray
        End Function

        Private Sub StoreValue(ByVal Row As ChartSeries.Serie.DataRows.DataRow, ByVal Index As Integer, ByVal Area As Region, ByVal Path As GraphicsPath, ByVal Value As Decimal, ByVal XName As String, ByVal Serie As ChartSeries.Serie)
            With Row.m_Region
                ' If the index falls outside the row's arrays, the region and path are disposed
                ' and no value text is recorded. The path array is optional, so a row without one
                ' keeps only the region.
                If .m_DataMultipleRegions IsNot Nothing AndAlso Index <= .m_DataMultipleRegions.GetUpperBound(0) Then
                    .m_DataMultipleRegions(Index) = Area
                    If .m_DataMultiplePath IsNot Nothing Then .m_DataMultiplePath(Index) = Path
                    .m_Values(Index) = FormatValue(Serie, Value)
                    .m_XNames(Index) = XName
                Else
                    Area.Dispose()
                    If Path IsNot Nothing Then Path.Dispose()
                End If
            End With
        End Sub

    End Class

End Namespace
