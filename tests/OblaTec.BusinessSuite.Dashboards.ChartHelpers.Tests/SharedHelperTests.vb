Imports System.Collections
Imports SpreadsheetGear
Imports SpreadsheetGear.Shapes
Imports OblaTec.BusinessSuite.Dashboards.Dashboards.ChartHelpers

Public Class SharedHelperTests

    ''' <summary>A dashboard's worksheet with its shapes (no part of the tree creates a workbook).</summary>
    Private Class Sheet
        Implements IWorksheet, IShapes
        ''' <summary>
        ''' Items holds the sheet's shapes, and ChartShape.Delete removes itself from this list, so
        ''' the test reads any deletion straight from it.
        ''' </summary>
        Friend ReadOnly Items As New List(Of IShape)
        Public Property Name As String Implements IWorksheet.Name
        Public ReadOnly Property Workbook As IWorkbook Implements IWorksheet.Workbook
        ''' <summary>
        ''' The sheet is its own shape collection, so walking worksheet.Shapes enumerates Items.
        ''' </summary>
        Public ReadOnly Property Shapes As IShapes Implements IWorksheet.Shapes
            Get
                Return Me
            End Get
        End Property
        Public Property ProtectContents As Boolean Implements IWorksheet.ProtectContents
        Public ReadOnly Property WindowInfo As IWorksheetWindowInfo Implements IWorksheet.WindowInfo
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            ' Enumerating an array copy means a shape can delete itself from Items during the walk
            ' without invalidating a List enumerator.
            Return Items.ToArray().GetEnumerator()
        End Function
    End Class

    Private Class ChartShape
        Implements IShape
        Private ReadOnly m_Sheet As Sheet
        Sub New(sheet As Sheet, name As String)
            m_Sheet = sheet
            Me.Name = name
        End Sub
        ''' <summary>
        ''' Every ChartShape reports ShapeType.Chart, so in this test only the name tells the shapes
        ''' apart.
        ''' </summary>
        Public ReadOnly Property Type As ShapeType = ShapeType.Chart Implements IShape.Type
        Public Property Name As String Implements IShape.Name
        Public ReadOnly Property Chart As Charts.IChart Implements IShape.Chart
        Public Sub Delete() Implements IShape.Delete
            m_Sheet.Items.Remove(Me)
        End Sub
    End Class

    <Fact>
    Public Sub DeleteShapesWithANameDeletesOnlyThatShapeOfTheType()
        Dim sheet As New Sheet()
        sheet.Items.AddRange({New ChartShape(sheet, "Sales"), New ChartShape(sheet, "Costs")})

        ' Of "Sales" and "Costs", both charts, only "Sales" matches the name, so one deletion is
        ' returned and "Costs" is left.
        Assert.Equal(1, SharedHelper.DeleteShapes(sheet, ShapeType.Chart, "Sales"))
        Assert.Equal(New String() {"Costs"}, sheet.Items.Select(Function(x) x.Name).ToArray())
    End Sub

End Class
