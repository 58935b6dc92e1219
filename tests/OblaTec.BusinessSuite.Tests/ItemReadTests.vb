Imports OblaTec.BW2Browser
Imports OblaTec.BW2Global

''' <summary>
''' Marking an item unread: the event the session posts (which the portal hands back to every
''' session of the user, this one too) must tell the item unread.
''' </summary>
Public Class ItemReadTests

    ''' <summary>The portal's server event service as it receives the client's events.</summary>
    Private Class PostedEvents
        Implements IServerEventService
        Public Shared ReadOnly Types As New List(Of ServerEventEnum)
        Public Sub PostEvent(context As ServerEventContext, info As ServerEventInfo) Implements IServerEventService.PostEvent
            Types.Add(info.EventType)
        End Sub
    End Class

    <Fact>
    Public Sub MarkingAnItemUnreadPostsTheUnreadEvent()
        Dim p = LoggedInPortal.Begin()
        Nortavex.ContainerFactory.Register(Of PostedEvents, IServerEventService)()
        LoggedInPortal.Rows("SELECT Item_BOID FROM tbw2Items", "Item_BOID", 1101L)
        p.User.IsItemRead(4711) = True
        PostedEvents.Types.Clear()

        p.User.IsItemRead(4711) = False
        Using script = p.CreateDBScript()
            p.User.SetItemRead(script, 4712, 1101, 0, False)
        End Using

        Assert.Equal(New Object() {ServerEventEnum.ItemUnreadEvent, ServerEventEnum.ItemUnreadEvent}, PostedEvents.Types.Cast(Of Object)())
    End Sub
End Class
