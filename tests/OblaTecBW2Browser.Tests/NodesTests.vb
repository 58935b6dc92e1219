Imports OblaTec.BW2Browser.Tools

Public Class NodesTests

    ''' <summary>
    ''' A node whose children were all removed by key takes new children again (as a menu item
    ''' does after RemoveIntermediateNode).
    ''' </summary>
    <Fact>
    Public Sub Add_UnderANodeWhoseChildrenWereRemoved()
        Dim n As New Nodes()
        n.Add("File", "")
        n.Add("Open", "File")
        n.RemoveChildren("File")
        n.Add("Save", "File")
        Assert.Equal(n.GetIndex("Save"), n.GetNodeK("File").FirstChild)
        Assert.Equal(1, n.GetNodeK("File").ChildCount)
    End Sub

End Class
