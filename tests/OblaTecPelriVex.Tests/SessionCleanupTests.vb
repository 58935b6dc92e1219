Imports System.Reflection

''' <summary>
''' The statistics tick of a running portal ends the sessions whose live tick is older than 20
''' minutes, on the local database.
''' </summary>
<Collection("database")>
Public Class SessionCleanupTests
    <Fact>
    Public Sub StatisticsTick_EndsTheSessionsWithoutLiveTicksFor20Minutes()
        Using app As Application = TestDatabase.NewApplication(running:=True)
            Dim dead As Session = TestDatabase.NewSession(app)
            Dim live As Session = TestDatabase.NewSession(app)
            TestDatabase.Scalar("UPDATE tbw2Sessions SET Session_LiveTickDate = NOW() - INTERVAL 21 MINUTE WHERE Session_ID = ?", dead.m_ID)
            ' The first tick comes 5 to 65 seconds after the start; it is brought forward.
            Dim timer = CType(GetType(Portal).GetProperty("m_StatTimer", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(app.Portal(TestDatabase.PortalGuid)), Timers.Timer)
            timer.Interval = 100
            Dim endedBy As Object = DBNull.Value
            For i As Integer = 1 To 100
                endedBy = TestDatabase.Scalar("SELECT Session_EndedBy_Session_Guid FROM tbw2Sessions WHERE Session_ID = ?", dead.m_ID)
                If Not IsDBNull(endedBy) Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Assert.Equal(dead.m_Guid.ToString(), endedBy)
            Assert.True(IsDBNull(TestDatabase.Scalar("SELECT Session_End FROM tbw2Sessions WHERE Session_ID = ?", live.m_ID)))
        End Using
    End Sub
End Class
