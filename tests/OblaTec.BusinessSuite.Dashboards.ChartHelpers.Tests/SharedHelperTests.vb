Imports SpreadsheetGear
Imports SpreadsheetGear.Shapes
Imports OblaTec.BusinessSuite.Dashboards.Dashboards.ChartHelpers

Public Class SharedHelperTests

    <Fact>
    Public Sub DeleteShapesWithANameDeletesOnlyThatShapeOfTheType()
        Dim sheet As IWorksheet = Nothing
        For Each s As IWorksheet In Factory.GetWorkbook().Worksheets
            sheet = s
        Next
        sheet.Shapes.AddChart(0, 0, 100, 100).Name = "Sales"
        sheet.Shapes.AddChart(0, 0, 100, 100).Name = "Costs"

        Assert.Equal(1, SharedHelper.DeleteShapes(sheet, ShapeType.Chart, "Sales"))
        Dim names = sheet.Shapes.Cast(Of IShape)().Select(Function(x) x.Name).ToArray()
        Assert.Equal(New String() {"Costs"}, names)
    End Sub

End Class
