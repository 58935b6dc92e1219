Imports OblaTec.BW2Browser.Tools

Public Class ListItemsTests

    <Fact>
    Public Sub ButtonSelect_OnAClearedList_SelectsNothing()
        Dim l As New ListItems()
        l.Add("A", "A")
        l.Clear()
        l.Type = ListItems.ListItemsType.ButtonSelect
        ' Switching an emptied list to ButtonSelect must not select anything, so SelectedItem
        ' stays Nothing.
        Assert.Null(l.SelectedItem)
    End Sub

End Class
