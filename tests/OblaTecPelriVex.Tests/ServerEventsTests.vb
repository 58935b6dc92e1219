Imports OblaTec.PelriVex.Transactions

''' <summary>
''' ServerEvents: events posted to the portal's database reach the long-polling session they
''' are meant for, and no other.
''' </summary>
<Collection("database")>
Public Class ServerEventsTests
    Implements IDisposable

    Private ReadOnly m_app As Application
    Private ReadOnly m_portal As Portal
    ''' <summary>
    ''' The initializer runs before the constructor body, so this captures the shared MAXWAITTIME
    ''' before it is changed, and Dispose can put it back for later test classes.
    ''' </summary>
    Private ReadOnly m_oldWait As Integer = ServerEvents.MAXWAITTIME

    Public Sub New()
        IOHandler.ExtendedMessageHandler = New DefaultExtendedMessageHandler()
        ' MAXWAITTIME is shared across the process, so this lowered limit of 3 holds for every
        ' test in the class until Dispose restores m_oldWait.
        ServerEvents.MAXWAITTIME = 3
        ' With running:=True the portal is added without "Stopped", so, per NewApplication, its
        ' timers and event polling run.
        m_app = TestDatabase.NewApplication(running:=True)
        m_portal = m_app.Portal(TestDatabase.PortalGuid)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_app.Dispose()
        ' The application is disposed before the shared wait limit goes back to its old value.
        ServerEvents.MAXWAITTIME = m_oldWait
    End Sub

    Private Function NewHandler() As IOHandler
        Dim ioh As New IOHandler()
        ioh.Init(m_app, New ApplicationLogWriter())
        Return ioh
    End Function

    ''' <summary>
    ''' Builds a user and an open session row, then registers the session in the application by its
    ''' Guid; the unknown-session test relies on a session that skips both steps.
    ''' </summary>
    Private Function LoggedIn() As Session
        Dim sess As Session = TestDatabase.NewSession(m_app)
        m_app.Session(sess.m_Guid) = sess
        Return sess
    End Function

    ''' <summary>
    ''' Posts one event in a transaction of its own: begin, post, commit, with Close in Finally
    ''' whether or not the commit succeeds. Tests pass Long.MaxValue where a source, destination or
    ''' session should match no one.
    ''' </summary>
    Private Sub Post(ByVal type As ServerEventEnum, ByVal itemID As Long, ByVal sourceID As Long, ByVal destinationID As Long, ByVal sessionID As Long)
        Dim sg As StorageGroup = m_portal.CreateStorageGroup(True)
        Try
            sg.Begin()
            ' Only the type, item, source, destination and session vary between tests; the 1 and
            ' the empty text are the same for every post.
            m_portal.PostServerEvent(sg, type, itemID, 1, sourceID, destinationID, "", sessionID)
            sg.Commit()
        Finally
            sg.Close()
        End Try
    End Sub

    Private Shared Function LastEventID() As Long
        ' COALESCE turns an empty event table into 0, so the baseline is still a number; tests
        ' read it before posting, so only events posted afterwards count.
        Return CLng(TestDatabase.Scalar("SELECT COALESCE(MAX(ServerEvent_ID), 0) FROM tpelriVexEvents"))
    End Function

    ''' <summary>
    ''' Reads the frame GetEvents wrote: last event id, count, field names and types, then the
    ''' values column by column. Returns the type ids and item ids of the events.
    ''' </summary>
    Private Shared Function ReadFrame(ByVal b() As Byte, ByRef lastID As Long) As List(Of Long())
        ' Layout read here: Int64 last id, Int32 row count, Int32 field count, then a name string
        ' and a type byte per field, then the values column by column, all rows of one field
        ' before the next.
        Dim br As New BinaryReader(New MemoryStream(b))
        lastID = br.ReadInt64()
        Dim count As Integer = br.ReadInt32()
        Dim nFields As Integer = br.ReadInt32()
        Dim names As New List(Of String)
        Dim types As New List(Of DataTypeEnum)
        For i As Integer = 1 To nFields
            names.Add(br.ReadString())
            types.Add(CType(br.ReadByte(), DataTypeEnum))
        Next
        Dim columns As New Dictionary(Of String, List(Of Object))
        For f As Integer = 0 To nFields - 1
            Dim values As New List(Of Object)
            For r As Integer = 1 To count
                Select Case types(f)
                    ' tLong and tDate take 8 bytes and tInteger 4 bytes, widened to Long, so the
                    ' two id columns compare as Long below; every other type is read as a
                    ' length-prefixed string.
                    Case DataTypeEnum.tLong, DataTypeEnum.tDate : values.Add(br.ReadInt64())
                    Case DataTypeEnum.tInteger : values.Add(CLng(br.ReadInt32()))
                    Case Else : values.Add(br.ReadString())
                End Select
            Next
            columns(names(f)) = values
        Next
        ' The frame must end in the EndOfStream type byte; if any read above used the wrong width,
        ' the stream would be out of step and this check would usually fail.
        Assert.Equal(CByte(DataTypeEnum.EndOfStream), br.ReadByte())
        Dim result As New List(Of Long())
        For r As Integer = 0 To count - 1
            ' Only the type and item columns are kept; for example, one UpdateEvent for item 4711
            ' yields a single entry {UpdateEvent, 4711}.
            result.Add(New Long() {CLng(columns("ServerEvent_Type_ID")(r)), CLng(columns("ServerEvent_Item_ID")(r))})
        Next
        Return result
    End Function

    Private Function Poll(ByVal sess As Session, ByVal since As Long, ByRef lastID As Long) As List(Of Long())
        Dim ms As New MemoryStream()
        Using ioh As IOHandler = NewHandler()
            ' GetEvents writes the frame into ms; the handler is disposed before the bytes are
            ' parsed.
            m_portal.ServerEvents.GetEvents(since, New BinaryWriter(ms), sess.m_ID, ioh)
        End Using
        Return ReadFrame(ms.ToArray(), lastID)
    End Function

    <Fact>
    Public Sub GetEvents_HandsAnEventForTheUserToItsSession()
        Dim sess As Session = LoggedIn()
        Dim since As Long = LastEventID()
        ' The source and session are Long.MaxValue, so neither matches the polling session; the
        ' destination is that session's user.
        Post(ServerEventEnum.UpdateEvent, 4711, Long.MaxValue, sess.m_UserID, Long.MaxValue)

        Dim lastID As Long
        Dim events As List(Of Long()) = Poll(sess, since, lastID)

        Assert.Single(events)
        Assert.Equal(CLng(ServerEventEnum.UpdateEvent), events(0)(0))
        Assert.Equal(4711L, events(0)(1))
        ' lastID past the baseline shows that the frame reports the id of the new event, the value
        ' the next poll would pass as since.
        Assert.True(lastID > since)
    End Sub

    <Fact>
    Public Sub GetEvents_DoesNotEchoAnUpdateToTheSessionThatMadeIt()
        Dim sess As Session = LoggedIn()
        Dim since As Long = LastEventID()
        ' The source is this user and the session is this session, so the event comes from the
        ' poller itself, with no destination user.
        Post(ServerEventEnum.UpdateEvent, 4712, sess.m_UserID, Long.MaxValue, sess.m_ID)

        Dim lastID As Long
        Dim events As List(Of Long()) = Poll(sess, since, lastID)

        Assert.Empty(events)
    End Sub

    <Fact>
    Public Sub GetEvents_KeepsAnEventForAnotherUserFromTheSession()
        Dim sess As Session = LoggedIn()
        Dim since As Long = LastEventID()
        ' Adding 100000 to the user id addresses some other user.
        Post(ServerEventEnum.UpdateEvent, 4713, Long.MaxValue, sess.m_UserID + 100000, Long.MaxValue)

        Dim lastID As Long
        Assert.Empty(Poll(sess, since, lastID))
    End Sub

    <Fact>
    Public Sub GetEvents_RefusesAnUnknownSession()
        ' This session was never added to m_app.Session, and -12345 matches no session row, so
        ' GetEvents is expected to throw BW2SecurityException.
        Dim sess As New Session(m_app)
        sess.m_ID = -12345
        Using ioh As IOHandler = NewHandler()
            Assert.Throws(Of BW2SecurityException)(Sub() m_portal.ServerEvents.GetEvents(0, New BinaryWriter(New MemoryStream()), sess.m_ID, ioh))
        End Using
    End Sub
End Class
