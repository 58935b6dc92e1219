Imports System.Reflection
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Controls.Grid
Imports OblaTec.BW2Browser.Tools

Public Class ControlFindsTests

    Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    ''' <summary>
    ''' A full refresh of a serie whose data column holds decimal values loads the serie without
    ''' marking it failed.
    ''' </summary>
    <Fact>
    Public Sub AChartLoadsASerieOfDecimalValues()
        Dim item = FormWithControl.Show("Chart")
        LoggedInPortal.Rows("FROM tChartSales", "Month,Amount", "Jan", 10D, "Feb", 40D)
        Try
            Dim chart = CType(item.Host.Control("Control1"), Chart)
            Dim columns As New Table()
            columns.Columns.Add("Month", DataTypeEnum.tString)
            columns.Columns.Add("Amount", DataTypeEnum.tDecimal)
            Dim serie = chart.Series.Add("Sales")
            serie.m_SQLSelect = "SELECT Month, Amount FROM tChartSales"
            serie.ColumnsCategoryAxis.Add(columns.Columns.Column("Month"))
            serie.ColumnsData.Add(columns.Columns.Column("Amount"))
            chart.OnRefreshData()
            Assert.False(serie.m_ChartException)
        Finally
            item.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Turning show-empty on in a cube grid's column filter whose values all start selected
    ''' keeps each value and marks the one the cube holds data for.
    ''' </summary>
    <Fact>
    Public Sub ShowingEmptyValuesKeepsTheSelectedValues()
        Dim item = FormWithControl.Show("TreeGrid")
        LoggedInPortal.Rows("FROM tCubeSales", "Region,Amount", 1L, 10D)
        Try
            Dim grid = CType(GetType(Forms.FormHost).GetField("m_ControlNames", Flags).GetValue(item.Host), Dictionary(Of String, Object)).Values.OfType(Of TreeGrid)().Single()
            grid.Container.Editmode = True
            Dim region As New TGHeaders.TGHeader(grid.m_RowGCHeaders)
            GetType(TGHeaders.TGHeader).GetField("m_FieldName", Flags).SetValue(region, "Region")
            grid.m_RowGCHeaders.Add(region)
            Dim amount As New TGHeaders.TGHeader(grid.m_MeasuresHeaders)
            GetType(TGHeaders.TGHeader).GetField("m_FieldName", Flags).SetValue(amount, "Amount")
            grid.m_MeasuresHeaders.Add(amount)
            ' The cube item as the portal opens it (its class has no constructor a test can call).
            GetType(TreeGrid).GetField("m_CubeBI", Flags).SetValue(grid, LoggedInPortal.OpenedItem(GetType(Cube), 9100, 1,
                "Runtime_SQLStatement", "SELECT Region, Amount FROM tCubeSales", "Runtime_SQLWhere", ""))
            Dim values As New Table()
            values.Columns.Add("Region", DataTypeEnum.tLong)
            values.Columns.Add("Name", DataTypeEnum.tString)
            values.Rows.Add(2)
            values.SetValue(0, "Region", 1L) : values.SetValue(0, "Name", "North")
            values.SetValue(1, "Region", 2L) : values.SetValue(1, "Name", "South")
            Dim filter As New Controls.Grid.Filters.ColumnFilter(region, New Cube.FilterColumn With {.Name = "Region", .AliasName = "", .Table = values, .IDColumn = "Region", .CaptionColumn = "Name"})
            filter.ShowEmptyValues = True
            Assert.Equal({1L, 2L}, {filter(1).ID, filter(2).ID})
            Assert.True(filter(1).IsSelected AndAlso filter(1).HasValue)
        Finally
            item.Close()
        End Try
    End Sub
End Class
