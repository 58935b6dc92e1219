Public Class DeleteInfoTests

    ''' <summary>
    ''' The custom items a delete is started with (Portal.DeleteItem's CustomItems) are what the
    ''' deleted items' handlers read back by key.
    ''' </summary>
    <Fact>
    Public Sub CustomItem_ReadsTheItemsTheDeleteWasStartedWith()
        Using di As New DeleteInfo(Nothing, Nothing)
            di.SetCustomItems(New Hashtable From {{"Attachment(7).Parent_Item_ID", 3L}})
            Assert.Equal(3L, di.CustomItem("Attachment(7).Parent_Item_ID"))
        End Using
    End Sub

End Class
