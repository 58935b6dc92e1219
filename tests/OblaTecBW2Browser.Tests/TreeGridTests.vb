Imports System.Reflection
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Controls.Grid
Imports OblaTec.BW2Browser.Tools

Public Class TreeGridTests

    Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    ''' <summary>
    ''' A form whose layout holds a grid opens with the grid built whole: its top-records list
    ''' holds the built-in values, and a statement given to it checks out.
    ''' </summary>
    <Fact>
    Public Sub AFormWithAGridOpens()
        Dim item = FormWithControl.Show("TreeGrid")
        Try
            Dim grid = GridOf(item)
            Assert.Equal(10, CType(GetType(TreeGrid).GetProperty("m_FilterTop_List", Flags).GetValue(grid), ListItems).Count)
            Assert.NotNull(GetType(TreeGrid).GetProperty("m_Views", Flags).GetValue(grid))
            GetType(TreeGrid).GetField("m_SQL", Flags).SetValue(grid, "SELECT Task_ID, Task_Name FROM terpTasks")
            Assert.Null(GetType(TreeGrid).GetMethod("CheckStatement", Flags).Invoke(grid, Nothing))
        Finally
            item.Close()
        End Try
    End Sub

    ''' <summary>The form's grid, found by its type.</summary>
    Private Function GridOf(item As BusinessObjects.BusinessItem) As TreeGrid
        Return CType(GetType(Forms.FormHost).GetField("m_ControlNames", Flags).GetValue(item.Host), Dictionary(Of String, Object)).Values.OfType(Of TreeGrid)().Single()
    End Function

    ''' <summary>
    ''' A hierarchical grid's average column: the parent of a leaf (20) and of a child whose own
    ''' child holds 10 shows (10 + 20) / 2.
    ''' </summary>
    <Fact>
    Public Sub AParentAverageCountsAChildThatHasChildren()
        Dim item = FormWithControl.Show("TreeGrid")
        Try
            Dim grid = GridOf(item)
            Dim t As New Table()
            t.Columns.Add("Amount", DataTypeEnum.tDecimal)
            t.Rows.Add(4)
            t.SetValue(2, "Amount", 10D)
            t.SetValue(3, "Amount", 20D)
            GetType(TreeGrid).GetProperty("m_Table", Flags).SetValue(grid, t)
            Dim nodes As New TGNodes(20, grid)
            nodes.Add(0, "1", 0)
            nodes.Add("1", "2", 1)
            nodes.Add("2", "3", 2)
            nodes.Add("1", "4", 3)
            GetType(TreeGrid).GetField("m_RowNodes", Flags).SetValue(grid, nodes)
            Dim column As New TGHeaders.TGHeader(New TGHeaders(grid, True))
            GetType(TGHeaders.TGHeader).GetField("m_FieldName", Flags).SetValue(column, "Amount")
            column.m_CalculateAverage = True
            Dim average = GetType(TreeGrid).GetMethod("SetLocalNumericValues", Flags).Invoke(grid, {column, nodes.Item("1")})
            Assert.Equal(15D, CDec(average))
        Finally
            item.Close()
        End Try
    End Sub

    ''' <summary>
    ''' A click on the ticked picture of a numeric yes/no cell that holds -1 (as the click itself
    ''' writes for yes) gives 0, not -1 again.
    ''' </summary>
    <Fact>
    Public Sub AClickOnATickedNumericCellGivesNo()
        Dim item = FormWithControl.Show("TreeGrid")
        Try
            Dim grid = GridOf(item)
            Dim t As New Table()
            t.Columns.Add("Done", DataTypeEnum.tInteger)
            t.Rows.Add(1)
            t.SetValue(0, "Done", -1)
            GetType(TreeGrid).GetProperty("m_Table", Flags).SetValue(grid, t)
            Dim nodes As New TGNodes(20, grid)
            nodes.Add(0, "1", 0)
            GetType(TreeGrid).GetField("m_RowNodes", Flags).SetValue(grid, nodes)
            Dim headers As New TGHeaders(grid, True)
            Dim column As New TGHeaders.TGHeader(headers) With {.m_DataType = DataTypeEnum.tInteger, .m_PictureBehaviour = TreeGrid.PictureBehaviour.TrueFalse, .m_Rect = New Rectangle(0, 0, 40, 20)}
            Dim row As New TGHeaders.TGHeader(headers) With {.m_Node = nodes.Item("1"), .m_FieldIndex = 1, .m_Rect = New Rectangle(0, 0, 40, 20)}
            GetType(TreeGrid).GetField("m_CellHeader", Flags).SetValue(grid, column)
            GetType(TreeGrid).GetField("m_CellRow", Flags).SetValue(grid, row)
            GetType(TreeGrid).GetField("m_BOIDColumn", Flags).SetValue(grid, "")
            GetType(TreeGrid).GetField("m_PicTrue", Flags).SetValue(grid, New Bitmap(16, 16))
            GetType(TreeGrid).GetField("m_PicFalse", Flags).SetValue(grid, New Bitmap(16, 16))
            Assert.Equal(0, CInt(GetType(TreeGrid).GetMethod("GetDirectClickNewValue", Flags).Invoke(grid, {5, 5})))
        Finally
            item.Close()
        End Try
    End Sub
End Class
