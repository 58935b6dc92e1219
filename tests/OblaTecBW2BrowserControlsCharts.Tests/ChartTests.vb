Imports System.Drawing
Imports Nortavex

''' <summary>
''' Tests the chart parts on their own, without a form: Y axis scaling, node hit tests, drawing into
''' a bitmap, legends and X axis nodes built from several columns, and the time scale.
''' </summary>
Public Class ChartTests

    ''' <summary>
    ''' Both overloads return the key unchanged, so any text the chart code looks up comes back as
    ''' the key itself and no translation data is needed.
    ''' </summary>
    Private Class Translations
        Implements ITranslationService

        Public Function GetTranslationByKey(key As String) As String Implements ITranslationService.GetTranslationByKey
            Return key
        End Function

        Public Function GetTranslationByKey(key As String, languageNumber As Integer) As String Implements ITranslationService.GetTranslationByKey
            Return key
        End Function
    End Class

    ''' <summary>
    ''' Runs once, before the first test of the class, so chart code that resolves
    ''' ITranslationService from ContainerFactory gets this key-echoing service.
    ''' </summary>
    Shared Sub New()
        ContainerFactory.Register(Of ITranslationService)(Function(c) New Translations())
    End Sub

    ''' <summary>
    ''' Builds a bar-chart Y axis whose nodes are created for the given maximum; the tests then read
    ''' its top node, its node count and its step.
    ''' </summary>
    Private Shared Function YAxis(maxValue As Double) As ChartAxes.Axis
        Dim axis As New ChartAxes.Axis(ChartAxes.AxisType.AxisY, ChartRender.ChartType.Bar)
        axis.CreateYAxisNodes(maxValue)
        Return axis
    End Function

    ''' <summary>
    ''' Every node is made visible; StartAngle matters only to the pie hit test, and LegendIndex
    ''' stays 0 unless it is given.
    ''' </summary>
    Private Shared Function NewNode(x As Single, y As Single, value As Object, Optional legend As Integer = 0, Optional startAngle As Single = 0) As ChartSeries.SerieNode
        Dim n As New ChartSeries.SerieNode()
        n.DataPoint = New PointF(x, y)
        n.Value = value
        n.LegendIndex = legend
        n.StartAngle = startAngle
        n.Visible = True
        Return n
    End Function

    ''' <summary>
    ''' Each row gives the maximum, the expected top and the step: 73 rounds up to 75 in steps of 5,
    ''' and even a maximum of 0 gets a top of 10 in steps of 2.
    ''' </summary>
    <Theory>
    <InlineData(73.0, 75.0, 5.0)>
    <InlineData(340.0, 350.0, 50.0)>
    <InlineData(7.0, 8.0, 1.0)>
    <InlineData(0.0, 10.0, 2.0)>
    Public Sub YAxisRoundsTheMaximumUpToAReadableTopWithEvenSteps(max As Double, top As Double, stepValue As Double)
        Dim axis As ChartAxes.Axis = YAxis(max)

        Assert.Equal(top, axis.GetYMaxNodeValue())
        ' The count includes the zero node: 75 / 5 + 1 = 16 nodes, and 10 / 2 + 1 = 6 nodes for
        ' the maximum of 0.
        Assert.Equal(CInt(top / stepValue) + 1, axis.CountNodes())
        Assert.Equal(stepValue, CDbl(axis(1).Value) - CDbl(axis(0).Value))
    End Sub

    <Fact>
    Public Sub AddingYNodesContinuesTheScaleWithTheSameStep()
        Dim axis As ChartAxes.Axis = YAxis(73)

        ' The scale for 73 ends at 75 with a step of 5, so two more nodes of that step end at 85.
        axis.AddNodes(2)

        Assert.Equal(85.0, axis.GetYMaxNodeValue())
    End Sub

    <Fact>
    Public Sub BarHitTestCoversTheColumnDownToTheXAxis()
        ' The column is 10 wide from the node's x of 20, its top is at the node's y of 50, and the
        ' X axis passed in lies at y 100. So 25,90 hits, 35,90 is right of the column and 25,40 is
        ' above its top.
        Dim serie As New ChartSeries.Serie("s")
        serie.Type = ChartRender.ChartType.Bar
        serie.SerieWidth = 10
        serie.Nodes.Add(NewNode(20, 50, 5.0))

        Assert.Equal(5.0, serie.GetSerieNodeByPosition(25, 90, New PointF(0, 100)).Value)
        ' A miss still returns a node, one whose Value is Nothing, because the assertion reads
        ' Value from the result.
        Assert.Null(serie.GetSerieNodeByPosition(35, 90, New PointF(0, 100)).Value)
        Assert.Null(serie.GetSerieNodeByPosition(25, 40, New PointF(0, 100)).Value)
    End Sub

    <Fact>
    Public Sub PieHitTestFindsTheSliceByAngle()
        ' With the centre at 100,100 and radius 50, 120,80 lies up and right inside the first
        ' slice, 80,120 lies down and left inside the second, and 190,190 is about 127 from the
        ' centre, outside the pie.
        Dim serie As New ChartSeries.Serie("s")
        serie.Type = ChartRender.ChartType.Pie
        serie.IPoint = New PointF(100, 100)
        serie.Radius = 50
        ' 1 of 4 is a quarter from twelve o'clock, 3 of 4 the rest.
        serie.Nodes.Add(NewNode(0, 0, 1.0, 0, -90))
        serie.Nodes.Add(NewNode(0, 0, 3.0, 0, 0))

        Assert.Equal(1.0, serie.GetSerieNodeByPosition(120, 80, PointF.Empty).Value)
        Assert.Equal(3.0, serie.GetSerieNodeByPosition(80, 120, PointF.Empty).Value)
        Assert.Null(serie.GetSerieNodeByPosition(190, 190, PointF.Empty).Value)
    End Sub

    ''' <summary>
    ''' Runs a Drawing session over an area from 0,0 that covers the whole bitmap. EndSession comes
    ''' before Blit, which copies the session's picture onto the target. The caller owns the
    ''' returned bitmap and disposes it.
    ''' </summary>
    Private Shared Function Render(series As ChartSeries, axes As ChartAxes, size As Size) As Bitmap
        Dim target As New Bitmap(size.Width, size.Height)
        Using g As Graphics = Graphics.FromImage(target)
            g.Clear(Color.White)
            Dim draw As New OblaTec.BW2Browser.Forms.Drawing(Color.White)
            draw.StartSession(g, Point.Empty, size)
            ' The session's own surface is cleared white too, because the blit copies it over the
            ' target and the tests expect white wherever nothing was drawn.
            draw.GetGraphics().Clear(Color.White)
            Dim r As New ChartRender(Nothing, New OblaTec.BW2Browser.Skin.ChartStyle())
            r.Draw = draw
            Dim area As New ChartControl.DrawContainer()
            area.Position = New PointF(0, 0)
            area.Size = New SizeF(size.Width, size.Height)
            r.DrawSeries(area, series, axes, Color.White)
            draw.EndSession()
            draw.Blit(g, Point.Empty)
        End Using
        Return target
    End Function

    ''' <summary>
    ''' The X axis runs along y 100 and the Y axis starts at the top-left corner, both 100 pixels
    ''' long, so a bar stands on y 100 of the 120 by 120 bitmap.
    ''' </summary>
    Private Shared Function Axes() As ChartAxes
        Dim a As New ChartAxes()
        Dim x As New ChartAxes.Axis(ChartAxes.AxisType.AxisX, ChartRender.ChartType.Bar)
        x.Position = New PointF(0, 100)
        x.Length = 100
        Dim y As ChartAxes.Axis = YAxis(100)
        y.Position = New PointF(0, 0)
        y.Length = 100
        a.AddAxis(x)
        a.AddAxis(y)
        Return a
    End Function

    <Fact>
    Public Sub BarsAreFilledFromTheirTopDownByTheScaledValueInThePaletteColour()
        Dim serie As New ChartSeries.Serie("s")
        serie.Type = ChartRender.ChartType.Bar
        serie.Visible = True
        serie.SerieWidth = 10
        serie.Nodes.Add(NewNode(20, 50, 50.0))
        Dim series As New ChartSeries()
        series.Add(serie)

        Using bmp As Bitmap = Render(series, Axes(), New Size(120, 120))
            ' 25,75 lies inside the bar: x 20 to 30, and for the value 50, y 50 down to the axis
            ' at 100. The expected colour is the palette colour that also identifies bars in
            ' ChartControlTests.
            Assert.Equal(Color.FromArgb(81, 121, 214).ToArgb(), bmp.GetPixel(25, 75).ToArgb())
            ' 25,40 is above the bar's top and 40,75 is right of it, so both must stay white.
            Assert.Equal(Color.White.ToArgb(), bmp.GetPixel(25, 40).ToArgb())
            Assert.Equal(Color.White.ToArgb(), bmp.GetPixel(40, 75).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub DrawnAreasKeepTheAreaUnderThePointsAsHitRegion()
        ' The line from 10,50 to 90,20 passes y 35 at x 50. So 50,90 lies between the line and the
        ' X axis, while 50,20 lies above the line.
        Dim serie As New ChartSeries.Serie("s")
        serie.Type = ChartRender.ChartType.Area
        serie.Visible = True
        serie.Nodes.Add(NewNode(10, 50, 50.0))
        serie.Nodes.Add(NewNode(90, 20, 80.0))
        Dim series As New ChartSeries()
        series.Add(serie)
        Dim a As ChartAxes = Axes()

        ' The bitmap is discarded; only the hit region that drawing leaves on the series is
        ' checked, so IsContains is called after the render.
        Render(series, a, New Size(120, 120)).Dispose()

        Assert.True(serie.IsContains(50, 90, a.GetYAxis()))
        Assert.False(serie.IsContains(50, 20, a.GetYAxis()))
    End Sub

    ''' <summary>
    ''' A series of year, quarter and month columns where 2022 ends and 2023 starts in the same
    ''' quarter, so the quarter run crosses the year boundary.
    ''' </summary>
    Private Shared Function YearQuarterMonthSerie() As ChartSeries.Serie
        ' One row holds 2022, quarter 4, month 12 and the other 2023, quarter 4, month 10, all as
        ' integers.
        Dim t As New OblaTec.BW2Browser.Tools.Table()
        For Each name As String In {"Year", "Quarter", "Month"}
            t.Columns.Add(name, OblaTec.BW2Global.DataTypeEnum.tInteger)
        Next
        t.Rows.Add(2)
        ' Each array holds the row index, then that row's year, quarter and month.
        For Each r() As Integer In {({0, 2022, 4, 12}), ({1, 2023, 4, 10})}
            t.SetValue(r(0), "Year", r(1)) : t.SetValue(r(0), "Quarter", r(2)) : t.SetValue(r(0), "Month", r(3))
        Next
        Dim serie As New ChartSeries.Serie("s")
        serie.DataTable = t
        ' Each of the three columns is added as both a value axis and a category axis, so legends
        ' and X axis nodes combine all three.
        For Each name As String In {"Year", "Quarter", "Month"}
            serie.AddColumnValueAxis(name, name)
            serie.AddColumnCategoryAxis(name, name)
        Next
        Return serie
    End Function

    <Fact>
    Public Sub LegendsOfThreeColumnsKeepTheYearsInOrder()
        Dim serie As ChartSeries.Serie = YearQuarterMonthSerie()

        serie.InitLegends()

        ' Legend values join year, quarter and month with underscores and keep 2022 before 2023,
        ' even though both rows share the quarter.
        Assert.Equal({"2022_4_12", "2023_4_10"}, serie.Legend.LegendList.Select(Function(l) CStr(l.Value)).ToArray())
    End Sub

    <Fact>
    Public Sub XAxisNodesOfThreeColumnsKeepTheOuterColumnInOrder()
        Dim serie As ChartSeries.Serie = YearQuarterMonthSerie()
        Dim axis As New ChartAxes.Axis(ChartAxes.AxisType.AxisX, ChartRender.ChartType.Bar)
        For i As Integer = 0 To 2
            axis.SetSortType(i, ChartRender.SortType.Acsending)
        Next

        ' The nodes are built from the series table and its three sorted category columns; the
        ' assertion below reads the first entry of each node's value list.
        axis.CreateXAxisNodes(serie.DataTable, serie.ColumnCategoryAxis, Nothing)

        ' A node's value lists the columns last to first (month, quarter, year), so the month
        ' is the outer sort here.
        Assert.Equal({10, 12}, Enumerable.Range(0, 2).Select(Function(i) CInt(CType(axis(i).Value, ArrayList)(0))).ToArray())
    End Sub

    ''' <summary>
    ''' A pie or donut on the year scale whose only legend is "North": January's 10 and March's
    ''' 30 are its slices, and the donut has a ring for each of the twelve months, no more.
    ''' </summary>
    <Theory>
    <InlineData(ChartRender.ChartType.Pie)>
    <InlineData(ChartRender.ChartType.Donut)>
    Public Sub AYearScaleWithOneLegendSumsItsMonths(type As ChartRender.ChartType)
        ' Three North rows: 4 and 6 in January, which the year scale adds up to 10, and 30 in
        ' March. VB date literals put the month first.
        Dim t As New OblaTec.BW2Browser.Tools.Table()
        t.Columns.Add("Day", OblaTec.BW2Global.DataTypeEnum.tDate)
        t.Columns.Add("Region", OblaTec.BW2Global.DataTypeEnum.tString)
        t.Columns.Add("Amount", OblaTec.BW2Global.DataTypeEnum.tDouble)
        t.Rows.Add(3)
        For Each r() As Object In {({0, #1/5/2024#, 4.0}), ({1, #1/20/2024#, 6.0}), ({2, #3/2/2024#, 30.0})}
            t.SetValue(CInt(r(0)), "Day", r(1)) : t.SetValue(CInt(r(0)), "Region", "North") : t.SetValue(CInt(r(0)), "Amount", r(2))
        Next
        Dim serie As New ChartSeries.Serie("s")
        serie.Type = type
        serie.DataTable = t
        serie.AddColumnCategoryAxis("Day", "Day")
        serie.AddColumnValueAxis("Region", "Region")
        serie.AddColumnData("Amount", "Amount")
        ' Legends are set up before the nodes, so North, the only value in the Region column, is
        ' the one legend the nodes are built for.
        serie.InitLegends()

        ' On the year scale a node's category index is a month from 0 to 11: January's 10 lands at
        ' 0 and March's 30 at 2. The assertions below skip nodes valued 0 and check that no index
        ' reaches 12.
        serie.CreateNodesTimeScale(Nothing, ChartAxes.AxisXType.Year, #6/1/2024#, New ChartAxes.Axis(ChartAxes.AxisType.AxisX, type))

        Assert.Equal({"0=10", "2=30"}, serie.Nodes.Where(Function(n) CDbl(n.Value) <> 0).Select(Function(n) n.CategoryIndex & "=" & CDbl(n.Value)).ToArray())
        Assert.True(serie.Nodes.All(Function(n) n.CategoryIndex < 12))
    End Sub
End Class

''' <summary>
''' Drives a chart inside a real form, with its rows read through the logged-in portal, and checks
''' the painted result.
''' </summary>
Public Class ChartControlTests

    ''' <summary>
    ''' A chart in a form's layout, given a bar series as a business item configures it (016's
    ''' Statistics): its rows come from the portal's database and the chart paints a bar a row,
    ''' as high as its value (40 is four times 10).
    ''' </summary>
    <Fact>
    Public Sub TheChartPaintsASeriesFromRows()
        Dim item = FormWithControl.Show("ChartControl")
        ' The sales rows are given before RefreshChartData runs the series statement.
        LoggedInPortal.Rows("FROM tTestSales", "Month,Amount", "Jan", 10D, "Feb", 40D)
        Try
            Dim chart = CType(item.Host.Control("Control1"), ChartControl)
            Dim s = chart.CreateSeries("Sales", ChartRender.ChartType.Bar, "SELECT Month, Amount FROM tTestSales")
            s.AddColumnCategoryAxis("Month", "Month")
            s.AddColumnData("Amount", "Amount")
            ' RefreshChartData loads the series rows and Refresh paints them; both run before the
            ' bitmap is taken.
            chart.RefreshChartData(False)
            chart.Refresh()

            Dim bmp As Bitmap = chart.GetChartAsBitmap()
            Dim bar As Integer = Color.FromArgb(81, 121, 214).ToArgb()
            ' For each pixel column, counts the pixels in the bar colour. Columns without any are
            ' dropped, so gaps between bars add no zero height and the ratio below never divides
            ' by zero.
            Dim heights = Enumerable.Range(0, bmp.Width).Select(Function(x) Enumerable.Range(0, bmp.Height).Count(Function(y) bmp.GetPixel(x, y).ToArgb() = bar)).Where(Function(h) h > 0).ToList()
            ' Bars of 40 and 10 should differ fourfold in height; the range 3.8 to 4.2 allows a
            ' pixel of rounding at the bar ends.
            Assert.InRange(heights.Max() / heights.Min(), 3.8, 4.2)
        Finally
            item.Close()
        End Try
    End Sub
End Class
