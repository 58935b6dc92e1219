''' <summary>
''' A session's variables written to its database row and read back into another session object.
''' </summary>
<Collection("database")>
Public Class SessionStateTests
    Implements IDisposable

    ''' <summary>
    ''' running is left False, so the portal is added "Stopped".
    ''' </summary>
    Private ReadOnly m_app As Application = TestDatabase.NewApplication()

    Public Sub Dispose() Implements IDisposable.Dispose
        m_app.Dispose()
    End Sub

    <Fact>
    Public Sub WriteState_ThenReadState_RestoresTheVariables()
        Dim sess As Session = TestDatabase.NewSession(m_app)
        sess.m_SessionVariables.m_HT("color") = "blue"
        ' A variable holding Nothing is expected back as an empty string.
        sess.m_SessionVariables.m_HT("empty") = Nothing
        sess.WriteState()

        Dim again As New Session(m_app)
        again.m_Portal = sess.m_Portal
        ' Only the portal and Guid are copied, so ReadState has just these to find the row by.
        again.m_Guid = sess.m_Guid
        again.ReadState()

        ' The variable is written as "color" and read as "Color", so the test expects names to
        ' match regardless of case.
        Assert.Equal("blue", again.m_SessionVariables.GetValue("Color"))
        Assert.Equal("", again.m_SessionVariables.GetValue("empty"))
        ' Indexing a name that was never set is expected to give False rather than throw.
        Assert.False(again.m_SessionVariables("missing"))
    End Sub

    <Fact>
    Public Sub ReadState_OfAnUnknownSessionFails()
        Dim sess As New Session(m_app)
        sess.m_Portal = TestDatabase.PortalGuid
        ' A fresh Guid has no session row, so ReadState is expected to throw BW2Exception.
        sess.m_Guid = Guid.NewGuid()
        Assert.Throws(Of BW2Exception)(Sub() sess.ReadState())
    End Sub
End Class
