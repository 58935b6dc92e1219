Imports SpreadsheetGear
Imports SpreadsheetGear.Shapes
Imports OblaTec.BusinessSuite.Dashboards.Dashboards.ChartHelpers

Public Class SharedHelperTests

    ''' <summary>A worksheet's charts as the view hands them over; a deleted chart leaves the list.</summary>
    Private Class Sheet
        Implements IWorksheet, IShapes
        Public ReadOnly Charts As New List(Of IShape)
        Public Property Name As String Implements IWorksheet.Name
        Public ReadOnly Property Workbook As IWorkbook Implements IWorksheet.Workbook
        Public Property ProtectContents As Boolean Implements IWorksheet.ProtectContents
        Public ReadOnly Property WindowInfo As IWorksheetWindowInfo Implements IWorksheet.WindowInfo
        Public ReadOnly Property Shapes As IShapes Implements IWorksheet.Shapes
            Get
                Return Me
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Charts.ToArray().GetEnumerator()
        End Function
    End Class

    Private Class Chart
        Implements IShape
        Public Sheet As Sheet
        Public Property Name As String Implements IShape.Name
        Public ReadOnly Property Chart As Charts.IChart Implements IShape.Chart
        Public ReadOnly Property Type As ShapeType Implements IShape.Type
            Get
                Return ShapeType.Chart
            End Get
        End Property
        Public Sub Delete() Implements IShape.Delete
            Sheet.Charts.Remove(Me)
        End Sub
    End Class

    <Fact>
    Public Sub DeleteShapesWithANameDeletesOnlyThatShapeOfTheType()
        Dim sheet As New Sheet()
        sheet.Charts.Add(New Chart With {.Sheet = sheet, .Name = "Sales"})
        sheet.Charts.Add(New Chart With {.Sheet = sheet, .Name = "Costs"})

        Assert.Equal(1, SharedHelper.DeleteShapes(sheet, ShapeType.Chart, "Sales"))
        Assert.Equal(New String() {"Costs"}, sheet.Charts.Select(Function(x) x.Name).ToArray())
    End Sub

End Class
