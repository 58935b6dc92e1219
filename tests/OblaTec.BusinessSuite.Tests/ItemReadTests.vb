Imports OblaTec.BW2Browser
Imports OblaTec.BW2Global

''' <summary>
''' Marking an item unread: the event the session posts (which the portal hands back to every
''' session of the user, this one too) must tell the item unread.
''' </summary>
Public Class ItemReadTests

    <Fact>
    Public Sub MarkingAnItemUnreadPostsTheUnreadEvent()
        Dim p = LoggedInPortal.Begin()
        LoggedInPortal.Rows("SELECT Item_BOID FROM tbw2Items", "Item_BOID", 1101L)
        p.User.IsItemRead(4711) = True
        LoggedInPortal.Events.Clear()

        p.User.IsItemRead(4711) = False
        Using script = p.CreateDBScript()
            p.User.SetItemRead(script, 4712, 1101, 0, False)
        End Using

        Assert.Equal(New Object() {ServerEventEnum.ItemUnreadEvent, ServerEventEnum.ItemUnreadEvent}, LoggedInPortal.Events.Select(Function(e) e.EventType).Cast(Of Object)())
    End Sub
End Class
