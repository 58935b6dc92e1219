Imports OblaTec.BW2Global.Security
Imports OblaTec.BW2Global.Transport
Imports OblaTec.PelriVex.Transactions

''' <summary>
''' The licence check: a portal without a licence, or with an altered one, is refused, and the
''' login and module leases behind the check are refused with it.
''' </summary>
<Collection("database")>
Public Class LicenseCheckerTests
    Implements IDisposable

    ''' <summary>
    ''' Started with running:=True, and each test's constructor runs LicenseChecker.Initialize
    ''' against it, so every test begins after its own initialisation.
    ''' </summary>
    Private ReadOnly m_app As Application

    Public Sub New()
        ' A shared setting on IOHandler, set before the application exists, so it is in place for
        ' every IOHandler that Send creates later.
        IOHandler.ExtendedMessageHandler = New DefaultExtendedMessageHandler()
        m_app = TestDatabase.NewApplication(running:=True)
        ' The portal's storage group is closed in Finally, whether Initialize returns or throws.
        Dim sg As StorageGroup = m_app("portals." & TestDatabase.PortalGuid).Create(True)
        Try
            LicenseChecker.Initialize(m_app, sg)
        Finally
            sg.Close()
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_app.Dispose()
    End Sub

    Private Shared Function StoredLicense() As Object
        ' A DBNull in PortalInfo_Stream means no licence is stored.
        Return TestDatabase.Scalar("SELECT PortalInfo_Stream FROM tbw2PortalInfo")
    End Function

    ''' <summary>
    ''' Sends a request the way the client does, unencrypted, and returns the answer's payload.
    ''' </summary>
    Private Function Send(ByVal sessionGuid As Guid, ByVal body() As Byte) As BinaryReader
        ' Request layout: a 0 byte, the session GUID's 16 bytes, the body length and the body; the
        ' answer has the same shape, a 0 byte and a length-prefixed payload.
        Dim ms As New MemoryStream()
        Dim bw As New BinaryWriter(ms)
        bw.Write(CByte(0))
        bw.Write(sessionGuid.ToByteArray())
        bw.Write(body.Length)
        bw.Write(body)
        Dim answer() As Byte
        Using ioh As New IOHandler()
            ' Each request gets its own handler, initialised against the test's application and
            ' disposed before the answer is parsed.
            ioh.Init(m_app, New ApplicationLogWriter())
            answer = ioh.HandleRequest(ms.ToArray(), 1)
        End Using
        Dim br As New BinaryReader(New MemoryStream(answer))
        Assert.Equal(CByte(0), br.ReadByte())
        Dim length As Integer = br.ReadInt32()
        Return New BinaryReader(New MemoryStream(br.ReadBytes(length)))
    End Function

    <Fact>
    Public Sub Initialize_WithoutLicense_EndsInAPermanentError()
        ' This precondition holds only while the test database has no licence; with one stored,
        ' the checks below would not hold.
        Assert.True(TypeOf StoredLicense() Is DBNull)
        Dim lc As LicenseChecker = LicenseChecker.Instance
        Assert.True(lc.HasPermanentError())
        Assert.False(lc.IsLicenseValid())
        Assert.Equal(LicenseState.Invalid, lc.LicenseInfo.GetLincenseState())
    End Sub

    <Theory>
    <InlineData("<License><Properties><Portal-GUID>5e0b7c1a-3d64-4f0e-9a51-2c8f4d7e6b13</Portal-GUID><MAC-Address></MAC-Address><ValidFrom>2020-01-01</ValidFrom><ValidTo>2099-12-31</ValidTo><WaitingPeriod>30</WaitingPeriod><DevelopmentAllowed>true</DevelopmentAllowed></Properties><Signature>00112233445566778899AABBCCDDEEFF</Signature></License>")>
    <InlineData("<License><Properties><Portal-GUID>5e0b7c1a-3d64-4f0e-9a51-2c8f4d7e6b13</Portal-GUID><ValidFrom>2020-01-01</ValidFrom><ValidTo>2099-12-31</ValidTo></Properties></License>")>
    <InlineData("not a licence")>
    Public Sub ReplaceLicense_RefusesAnAlteredOrUnsignedLicense(licenseXml As String)
        Dim sess As Session = TestDatabase.NewSession(m_app)
        Dim before As LicenseChecker = LicenseChecker.Instance

        ' The three inputs are a licence with a Signature element, one without, and plain text;
        ' each is refused, the same instance stays in place and nothing is stored.
        Dim state As LicenseState = LicenseChecker.Instance.ReplaceLicense(m_app, sess, licenseXml)

        Assert.Equal(LicenseState.Invalid, state)
        Assert.Same(before, LicenseChecker.Instance)
        Assert.True(TypeOf StoredLicense() Is DBNull)
    End Sub

    <Fact>
    Public Sub LeaseModule_IsRefusedWithoutLicense()
        Dim sess As Session = TestDatabase.NewSession(m_app)
        ' Without a licence both lease and release answer Unknown, and no lease row is written for
        ' the session.
        Assert.Equal(LicenseLeaseStatus.Unknown, LicenseChecker.Instance.LeaseModule(m_app, sess, 1))
        Assert.Equal(LicenseLeaseStatus.Unknown, LicenseChecker.Instance.ReleaseModule(m_app, sess, 1))
        Assert.Equal(0L, CLng(TestDatabase.Scalar("SELECT COUNT(*) FROM tbw2LicensesLeases WHERE LicenseLease_Session_Guid = ?", sess.GUID)))
    End Sub

    <Fact>
    Public Sub LicenseMessage_LeaseIsAnsweredUnknownWithoutLicense()
        Dim sess As Session = TestDatabase.NewSession(m_app)
        ' The session is registered with the application so that the GUID Send puts in the header
        ' resolves to it.
        m_app.Session(sess.m_Guid) = sess
        Dim ms As New MemoryStream()
        Dim bw As New BinaryWriter(ms)
        ' Body: message ID byte, then the Int32 values 1 and 3; the answer is one Int32 status.
        bw.Write(CByte(MessageID.LicenseMessageID))
        bw.Write(1)
        bw.Write(3)

        Dim answer As BinaryReader = Send(sess.m_Guid, ms.ToArray())

        Assert.Equal(CInt(LicenseLeaseStatus.Unknown), answer.ReadInt32())
    End Sub

    <Fact>
    Public Sub LoginMessage_WithTheRightPassword_IsRefusedWithoutLicense()
        Dim cs As New CryptoProvider()
        ' The check value is 20 random bytes encrypted with a key built from "pw", which this test
        ' treats as the administrator's password, so the refusal has to come from the licence.
        Dim userPass() As Byte = cs.GetRandomBytes(20)
        Dim salt() As Byte = cs.GetMAC(cs.GetMAC(""), "pw")
        Dim senc() As Byte = cs.Encrypt(userPass, salt, EncryptionMethod.AES128, CompressionMethod.None, MessageAuthenticationMethod.None)
        Dim sessionGuid As Guid = Guid.NewGuid()
        Dim ms As New MemoryStream()
        Dim bw As New BinaryWriter(ms)
        bw.Write(CByte(MessageID.LoginMessageID))
        bw.Write(sessionGuid.ToString())
        bw.Write(TestDatabase.PortalGuid)
        bw.Write(Guid.NewGuid().ToString())
        bw.Write("administrator")
        bw.Write(CByte(0))
        bw.Write(userPass)
        ' Only the first 27 bytes of the ciphertext are sent, the same length as the zero block in
        ' the wrong-password test.
        bw.Write(senc, 0, 27)
        bw.Write("")
        bw.Write("tests")
        bw.Write(5)
        bw.Write("test-computer")
        bw.Write(0)
        bw.Write(0L)

        ' A login carries Guid.Empty in the header because no session exists yet.
        Dim answer As BinaryReader = Send(Guid.Empty, ms.ToArray())

        Assert.Equal(CByte(0), answer.ReadByte())
        Assert.Equal("Login failed: No valid license.", answer.ReadString())
        ' The refused login leaves no session row under the GUID it asked for.
        Assert.Equal(0L, CLng(TestDatabase.Scalar("SELECT COUNT(*) FROM tbw2Sessions WHERE Session_Guid = ?", sessionGuid.ToString())))
    End Sub

    <Fact>
    Public Sub LoginMessage_WithAWrongPassword_IsRefusedBeforeTheLicenseCheck()
        Dim cs As New CryptoProvider()
        Dim ms As New MemoryStream()
        Dim bw As New BinaryWriter(ms)
        bw.Write(CByte(MessageID.LoginMessageID))
        bw.Write(Guid.NewGuid().ToString())
        bw.Write(TestDatabase.PortalGuid)
        bw.Write(Guid.NewGuid().ToString())
        bw.Write("administrator")
        bw.Write(CByte(0))
        bw.Write(cs.GetRandomBytes(20))
        ' 27 zero bytes stand where the encrypted check value goes, so the password check fails
        ' first and the answer names the password, not the licence.
        bw.Write(New Byte(26) {})
        bw.Write("")
        bw.Write("tests")
        bw.Write(5)
        bw.Write("test-computer")
        bw.Write(0)
        bw.Write(0L)

        Dim answer As BinaryReader = Send(Guid.Empty, ms.ToArray())

        Assert.Equal(CByte(0), answer.ReadByte())
        Assert.Equal("Login failed: Invalid Password", answer.ReadString())
    End Sub
End Class
