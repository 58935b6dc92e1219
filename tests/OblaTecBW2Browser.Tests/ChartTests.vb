Imports OblaTec.BW2Browser.Controls

Public Class ChartTests

    ''' <summary>
    ''' A time-scale serie copies the chart's category nodes, adds its own and sorts them: the new
    ''' node sorts into the copy.
    ''' </summary>
    <Fact>
    Public Sub NodesAddedToACopySortIntoTheCopy()
        Dim nodes As New Chart.Nodes()
        nodes.AddToRoot("b", "b", "b", "b")
        nodes.AddToRoot("c", "c", "c", "c")
        Dim copy = nodes.Clone()
        copy.AddToRoot("a", "a", "a", "a")
        copy.Sort()
        Assert.Equal({"a", "b", "c"}, copy(0).m_Children.Take(3).Select(Function(i) copy(i).Key))
    End Sub
End Class
