Imports System.Reflection
Imports System.Threading.Tasks

Public Class ChartFindsTests

    ''' <summary>
    ''' A chart laid out before its series are given has no series selected. A left-click in the
    ''' chart area beside the bars ends, and the selection stays as it was.
    ''' </summary>
    <Fact>
    Public Sub ALeftClickBesideTheSeriesWithNoneSelectedEnds()
        Dim item = FormWithControl.Show("ChartControl")
        LoggedInPortal.Rows("FROM tTestSales", "Month,Amount", "Jan", 10D, "Feb", 40D)
        Try
            Dim chart = CType(item.Host.Control("Control1"), ChartControl)
            Dim s = chart.CreateSeries("Sales", ChartRender.ChartType.Bar, "SELECT Month, Amount FROM tTestSales")
            s.AddColumnCategoryAxis("Month", "Month")
            s.AddColumnData("Amount", "Amount")
            chart.RefreshChartData(False)
            chart.Refresh()
            Dim area = CType(GetType(ChartControl).GetField("m_ChartArea", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(chart), ChartControl.DrawContainer)
            Dim corner As PointF = area.Position
            Dim mouseDown = GetType(OblaTec.BW2Browser.Forms.Control).GetMethod("MouseDown", BindingFlags.NonPublic Or BindingFlags.Instance)

            Dim click = Task.Run(Sub() mouseDown.Invoke(chart, {CInt(corner.X) + 1, CInt(corner.Y) + 1, System.Windows.Forms.MouseButtons.Left}))

            Assert.True(click.Wait(10000))
            Assert.True(s.Selected)
        Finally
            item.Close()
        End Try
    End Sub
End Class
