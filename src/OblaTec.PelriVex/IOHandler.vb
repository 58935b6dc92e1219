Imports System.Collections.Specialized
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Web
Imports System.Data.SqlClient
Imports OblaTec.BW2Global
Imports OblaTec.BW2Global.Security
Imports OblaTec.PelriVex.Transactions
Imports OblaTec.PelriVex.Tools
Imports System.Text
Imports System.Globalization

''' <summary>
''' Handles client requests sent over a binary protocol, plus text, function and download calls made
''' directly by other hosts. The byte-level HandleRequest unwraps the frame, decrypts or
''' decompresses it with the session key or the server's public key, and passes the message id to a
''' private dispatcher. That dispatcher calls the handler for login, re-authentication, logout,
''' script steps, server-event polling, license requests, client-file sync, remote procedure calls
''' or passkey challenges. Init must run before any request, because the application and logger it
''' stores are used throughout. The script table, custom values, client certificate and polling flag
''' are kept per instance.
''' </summary>
Public Class IOHandler
    Implements BW2Global.LogWriter
    Implements IDisposable

    ''' <summary>
    ''' An exception carrying a redirect target string. The byte-level HandleRequest rethrows it
    ''' untouched instead of turning it into an error frame, so it reaches that method's caller.
    ''' </summary>
    Public Class RedirectException
        Inherits System.ApplicationException

        Private m_redirectTo As String

        Public Sub New(ByVal redirectTo As String)
            m_redirectTo = redirectTo
        End Sub

        Public ReadOnly Property RedirectTo As String
            Get
                Return m_redirectTo
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Shared by every handler instance. It gates only log; logError always writes.
    ''' </summary>
    Public Shared IsLogging As Boolean = False

    ''' <summary>
    ''' Needs Init to have supplied a logger whenever IsLogging is set, since the message goes
    ''' straight to that logger.
    ''' </summary>
    Public Sub log(ByVal s As String) Implements LogWriter.log
        If IsLogging Then
            m_Logger.log(s)
        End If
    End Sub

    ''' <summary>
    ''' Writes regardless of IsLogging, so failures are recorded even when routine logging is off.
    ''' The logger from Init must be present.
    ''' </summary>
    Public Sub logError(ByVal s As String) Implements LogWriter.logError
        m_Logger.logError(s)
    End Sub

    ''' <summary>
    ''' Sent to clients in the login reply and in the header of the download reply.
    ''' </summary>
    Private Const ServerVersion As Integer = 12
    ''' <summary>
    ''' Fallback lifetime in days used by CheckPasswordExpiration when the portal's expiration
    ''' setting does not parse as an integer.
    ''' </summary>
    Private Const DefaultPasswordExpirationDays As Integer = 180

    Private App As Application
    Private m_Logger As LogWriter

    ''' <summary>
    ''' Set at the start of both HandleRequest and HandleTextRequest, and handed to the RPCRequest
    ''' objects built for remote calls.
    ''' </summary>
    Friend RequestID As Long
    ''' <summary>
    ''' Abort only sets this flag; nothing in this class clears it.
    ''' </summary>
    Friend m_abort As Boolean = False

    ''' <summary>
    ''' Filled by SetCertificate from the host's client certificate and checked by
    ''' ValidateClientCertificate during login. It stays Nothing when the request carried no
    ''' certificate or the certificate could not be read.
    ''' </summary>
    Private m_certificate As X509Certificate2 = Nothing

    ''' <summary>
    ''' Shared hook that brackets every script message. BeginRequest runs before the script and
    ''' EndRequest after it, even on failure, so it must be assigned before any script message
    ''' arrives.
    ''' </summary>
    Public Shared ExtendedMessageHandler As IExtendedMessageHandler

    ''' <summary>
    ''' Shared verifier for passkey sign-in. HandleLoginMessage calls it only when the login message
    ''' announces a passkey.
    ''' </summary>
    Public Shared WindowsHelloAuthService As IWindowsHelloVerifyService

    ''' <summary>
    ''' Keeps the application and logger for later requests. A missing logger is reported through
    ''' the global application log with this instance's hash code, and Init still completes.
    ''' </summary>
    Public Sub Init(ByVal appl As OblaTec.PelriVex.Application, ByVal logger As LogWriter)
        App = appl
        m_Logger = logger

        If logger Is Nothing Then BW2Global.Application.logError("Init LOGGER is Nothing on " & GetHashCode())
    End Sub

    Public Sub Abort()
        m_abort = True
    End Sub

    ''' <summary>
    ''' Drops the application and logger and empties the script and custom-value tables. The
    ''' instance needs Init again before it can handle requests.
    ''' </summary>
    Public Sub Clear()
        m_Logger = Nothing
        App = Nothing
        If scripts IsNot Nothing Then
            scripts.Clear()
        End If
        If m_customValues IsNot Nothing Then
            m_customValues.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Clears the instance and then drops both tables, so a second Dispose finds them Nothing and
    ''' skips emptying them.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Clear()
        scripts = Nothing
        m_customValues = Nothing
    End Sub

    ''' <summary>
    ''' Byte-level entry point. The request frame is one flags byte, a 16-byte session guid, an
    ''' Int32 body length and the body; bit 1 selects the server's public key, bit 2 marks
    ''' encryption and bit 4 compression. The reply is either status 0, an Int32 length and the
    ''' payload processed with the same key and flags, or status 1 followed by exception message,
    ''' stack trace, mark and SQL error code, always unencrypted. Example: flags 6 on a known
    ''' session mean AES with gzip under the session key.
    ''' </summary>
    Public Function HandleRequest(ByVal b() As Byte, ByVal reqID As Long) As Byte()

        RequestID = reqID

        ' The request buffer is wrapped read-only. When the body is decrypted, these reader
        ' variables are replaced with ones over the plaintext.
        Dim bmsgIn As New MemoryStream(b, False)
        Dim msgIn As New BinaryReader(bmsgIn)
        ' The response body is collected here first, at 1 MiB initial capacity, so it can be
        ' compressed or encrypted as a whole before the outer frame is built.
        Dim bmsgOut As New MemoryStream(1024 * 1024)
        Dim msgOut As New BinaryWriter(bmsgOut)
        Dim cs As CryptoProvider = Nothing
        Dim sess As Session = Nothing
        Try
            Dim flags As Byte = msgIn.ReadByte()
            Dim sessguid As New Guid(msgIn.ReadBytes(16))
            ' Used only to cut off the body for decryption. For a plain frame, the message id is
            ' read directly after this field.
            Dim len As Integer = msgIn.ReadInt32()
            Dim pubkey() As Byte = Nothing
            Dim ecrypted As Boolean = (flags And 2) <> 0
            Dim comp As Boolean = (flags And 4) <> 0

            ' Lookup session
            sess = App.Session(sessguid)
            If sess Is Nothing Then
                log("Session request " & sessguid.ToString() & " is UNKNOWN. Looking up Database.")
                ' An empty guid means the client has no session yet, as for a login, download or
                ' challenge request. In that case the database lookup is skipped and sess stays
                ' Nothing.
                If Not (sessguid.Equals(Guid.Empty)) Then
                    ' Restores a session missing from the in-memory cache from its open database
                    ' row, including its encryption key, so its encrypted frames still decrypt.
                    sess = SessionLookup(sessguid)
                End If
            End If

            ' Decrypt if flags set
            If ecrypted OrElse comp Then
                ' Compression without encryption also goes through the crypto provider, which
                ' handles both in one call. cs is created only here, so the reply steps below use
                ' it only under the same flags.
                cs = New CryptoProvider()
                ' Bit 1 lets a client encrypt before it has a session key, as the login message
                ' does. Without bit 1, the key stored with the session is required.
                If (flags And 1) <> 0 Then
                    pubkey = CryptoProvider.PublicKey()
                Else
                    ' An encrypted frame whose session is neither cached nor found in the database
                    ' cannot be decrypted, so the error frame tells the client the session is
                    ' closed.
                    If sess Is Nothing Then Throw New PelriVexException("Session has been closed", "")
                    pubkey = sess.m_EncryptionKey
                End If
                b = msgIn.ReadBytes(len)
                ' Decryption replaces the body; the message id and all message fields are then
                ' read from the plaintext.
                b = cs.Decrypt(b, pubkey)
                msgIn.Close()
                bmsgIn = New MemoryStream(b, False)
                msgIn = New BinaryReader(bmsgIn)
            End If

            ' Handle request
            Try
                ' The first byte of the body picks the handler. It is also checked below to decide
                ' whether the reply gets an extra gzip layer.
                Dim message_id As Byte = msgIn.ReadByte()
                HandleRequest(msgIn, msgOut, sess, message_id, reqID)
                Dim bmsgOutArray() As Byte = Nothing
                ' This message id asks for a gzipped reply in addition to any transport
                ' compression. The GZipStream must be disposed before ToArray so its final block
                ' is written, and leaveOpen keeps the MemoryStream usable after that.
                If message_id = BW2Global.Transport.MessageID.DBScriptMessageCompressResponseID Then
                    Using ms As MemoryStream = New MemoryStream()
                        Using gzip As GZipStream = New GZipStream(ms, CompressionMode.Compress, True)
                            bmsgOut.Position = 0
                            bmsgOut.CopyTo(gzip)
                        End Using
                        bmsgOutArray = ms.ToArray()
                    End Using
                Else
                    bmsgOutArray = bmsgOut.ToArray()
                End If

                ' The body bytes are already copied out, so the working stream can be released
                ' before the outer frame is built.
                bmsgOut.Dispose()
                ' Encrypt if flags set
                If ecrypted Then
                    ' The reply uses the same key as the request. It gets AES128 with a SHA1 MAC
                    ' when encrypted, plus gzip when the compression bit was also set; compression
                    ' alone uses no cipher and no MAC.
                    If comp Then
                        bmsgOutArray = cs.Encrypt(bmsgOutArray, pubkey, EncryptionMethod.AES128, CompressionMethod.gzip, MessageAuthenticationMethod.SHA1)
                    Else
                        bmsgOutArray = cs.Encrypt(bmsgOutArray, pubkey, EncryptionMethod.AES128, CompressionMethod.None, MessageAuthenticationMethod.SHA1)
                    End If
                ElseIf comp Then
                    bmsgOutArray = cs.Encrypt(bmsgOutArray, pubkey, EncryptionMethod.None, CompressionMethod.gzip, MessageAuthenticationMethod.None)
                End If

                ' Create response including flag and 4 byte length field
                msgOut.Close()
                ' A fresh stream holds the outer frame: status byte 0, Int32 payload length, then
                ' the payload.
                bmsgOut = New MemoryStream()
                msgOut = New BinaryWriter(bmsgOut)
                msgOut.Write(CByte(0))
                msgOut.Write(bmsgOutArray.Length)
                msgOut.Write(bmsgOutArray)
                ' Traffic counters per portal. Bytes in is the length of the stream last read,
                ' which is the decrypted body when decryption happened; bytes out is the whole
                ' outer frame including its five header bytes.
                If sess IsNot Nothing AndAlso sess.Portal IsNot Nothing Then
                    Dim portal As Portal = App.Portal(sess.Portal)
                    portal.m_Count_Bytes_In += bmsgIn.Length
                    portal.m_Count_Bytes_Out += bmsgOut.Length
                End If
                bmsgOut.Close()
                ' MemoryStream.ToArray still returns the contents after Close, which is why the
                ' stream can be closed first.
                Return bmsgOut.ToArray()

            Catch ex1 As RedirectException
                ' Redirects are not turned into an error frame. They leave this method after the
                ' Finally block has closed the streams.
                Throw

            Catch ex As Exception
                ' Create response including flag and 4 byte length field and format exception 
                bmsgOut = New MemoryStream()
                ' Every other failure, including failures in the reply processing above, is sent
                ' back as status 1 with length-prefixed strings. This frame has no length field,
                ' no encryption and no compression.
                msgOut = New BinaryWriter(bmsgOut)
                msgOut.Write(CByte(1))
                Dim reported = ex
                ' Calls made through reflection wrap the real error. One level is unwrapped so the
                ' client sees the invoked method's message and stack trace.
                If TypeOf reported Is TargetInvocationException Then ' Reflection Exceptions
                    reported = ex.InnerException
                End If
                msgOut.Write(If(reported.Message, ""))
                msgOut.Write(If(reported.StackTrace, ""))
                ' The domain exception type adds its mark and SQL error code. For any other
                ' exception, an empty string and 0 are written, so the client always reads the
                ' same four fields.
                If TypeOf (reported) Is PelriVexException Then
                    msgOut.Write(If(CStr(CType(reported, PelriVexException).Mark), ""))
                    msgOut.Write(CType(reported, PelriVexException).SqlErrorCode)
                Else
                    msgOut.Write("")
                    msgOut.Write(0)
                End If
                bmsgOut.Close()
                ' Failures are written to the portal's server log only when a session with a
                ' portal is known.
                If sess IsNot Nothing AndAlso sess.Portal IsNot Nothing Then
                    If App Is Nothing Then
                        logError("HandleRequest: app is nothing")
                    Else
                        App.ServerLog(sess, ex.Message, ServerLogType.Error)
                    End If
                End If
                Return bmsgOut.ToArray()
            End Try
        Finally
            ' Runs on success, on an error frame and on a rethrown redirect alike, closing
            ' whichever stream instances the reader and writer hold at that point.
            msgIn.Close()
            msgOut.Close()
        End Try

    End Function

    ''' <summary>
    ''' Accepts a client certificate only when every check passes. Its chain must build with exactly
    ''' three elements and no status flags. The authentication certificate embedded in this assembly
    ''' must build a two-element chain whose root equals the client chain's root and whose leaf is
    ''' the client certificate's issuer. Any failure, including exceptions while building chains or
    ''' reading the resource, is logged and returns False; Nothing returns False without logging.
    ''' </summary>
    Private Function ValidateClientCertificate(ByVal clientCertificate As X509Certificate2) As Boolean
        If clientCertificate Is Nothing Then
            Return False
        End If

        BW2Global.Application.log("Request contains a certificate: " & clientCertificate.Subject)

        Dim chain = New X509Chain()
        ' Both chains use the same policy: no revocation lookup, no relaxed verification flags,
        ' evaluated at the current local time.
        chain.ChainPolicy.RevocationMode = X509RevocationMode.NoCheck
        chain.ChainPolicy.RevocationFlag = X509RevocationFlag.EntireChain
        chain.ChainPolicy.VerificationFlags = X509VerificationFlags.NoFlag
        chain.ChainPolicy.VerificationTime = DateTime.Now

        Try
            If Not chain.Build(clientCertificate) Then
                Throw New ApplicationException("Failed to build certificate chain for the client certificate")
            End If

            ' Element 0 is the client certificate, element 1 its issuer and element 2 the root.
            ' The comparisons below depend on this exact depth.
            If chain.ChainElements Is Nothing OrElse chain.ChainElements.Count <> 3 Then
                Throw New ApplicationException("Client certificate chain should contain 3 elements")
            End If

            ' A status value of 0 means no error. Any nonzero flag, such as an untrusted root or
            ' an expired element, rejects the certificate.
            For Each chainStatus In chain.ChainStatus
                If CInt(chainStatus.Status) <> 0 Then
                    Throw New ApplicationException(
                        "Certificate in the certificate chain has a wrong status: " & CInt(chainStatus.Status))
                End If
            Next

            Dim authCertificate As X509Certificate2 = Nothing
            ' The authentication certificate is loaded from an embedded manifest resource each
            ' time this method runs.
            Using resourceStream = Assembly.GetExecutingAssembly().GetManifestResourceStream(
                                   "OblaTec.PelriVex.NortavexPrimeAuthenticationPublicKey.cer")
                Dim certificateBytes(CInt(resourceStream.Length)) As Byte
                resourceStream.Read(certificateBytes, 0, certificateBytes.Length)
                authCertificate = New X509Certificate2(certificateBytes)
            End Using

            Dim authChain = New X509Chain()
            authChain.ChainPolicy.RevocationMode = X509RevocationMode.NoCheck
            authChain.ChainPolicy.RevocationFlag = X509RevocationFlag.EntireChain
            authChain.ChainPolicy.VerificationFlags = X509VerificationFlags.NoFlag
            authChain.ChainPolicy.VerificationTime = DateTime.Now

            authChain.Build(authCertificate)

            ' For this chain the element count decides acceptance: element 0 is the authentication
            ' certificate and element 1 its root.
            If authChain.ChainElements Is Nothing OrElse authChain.ChainElements.Count <> 2 Then
                Throw New ApplicationException("Authentication certificate chain should contain 2 elements")
            End If

            ' Both chains must end at the same root certificate.
            If Not authChain.ChainElements(1).Certificate.Equals(chain.ChainElements(2).Certificate) Then
                Throw New ApplicationException("Authentication and clients certificates should have the same chain root")
            End If

            ' The client certificate must be issued directly by the embedded authentication
            ' certificate. A client certificate signed by another intermediate under the same root
            ' is rejected.
            If Not authChain.ChainElements(0).Certificate.Equals(chain.ChainElements(1).Certificate) Then
                Throw New ApplicationException("Client certificate should be signed with the authentication certificate")
            End If

            BW2Global.Application.log("Certificate has been successfully validated")
        Catch ex As Exception
            BW2Global.Application.logError("Certificate validation failed: " & ex.Message)
            Return False
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Dispatches one decoded message. When a session is known, its portal must be running and the
    ''' session is marked as accessed under a lock on the session object. Most message ids need a
    ''' session and fail with an expired-session error without one. Logout without a session does
    ''' nothing, and download and challenge requests never use one. An id matching no case writes
    ''' nothing, so the caller sends a success frame with an empty payload.
    ''' </summary>
    Private Sub HandleRequest(ByVal msgIn As BinaryReader, ByVal msgOut As BinaryWriter, ByVal sess As Session,
                              ByVal message_id As Byte, ByVal reqID As Long)

        If sess IsNot Nothing Then
            If Not App.Portal(sess.Portal).m_isrunning Then Throw New WebException("Portal has been temporarily stopped",
                                                         WebExceptionStatus.ProtocolError)
            ' Locking the session object serialises this flag with the polling state changed in
            ' HandleServerEventMessage, which takes the same lock.
            SyncLock sess
                sess.m_Accessed = True
            End SyncLock
        End If
        Select Case message_id
            ' Both script ids share one handler. The compressed variant differs only in the extra
            ' gzip layer the caller adds.
            Case BW2Global.Transport.MessageID.DBScriptMessageID, BW2Global.Transport.MessageID.DBScriptMessageCompressResponseID
                If sess Is Nothing Then Throw New PelriVexException("Session expired", "")
                log("DBScript Message")
                ' EndRequest sits in Finally, so it runs and can write to the reply even when the
                ' script throws. Its output follows the script's.
                ExtendedMessageHandler.BeginRequest(msgIn, sess, reqID)
                Try
                    HandleDBScriptRequest(msgIn, msgOut, sess)
                Finally
                    ExtendedMessageHandler.EndRequest(msgOut, reqID)
                End Try
            Case BW2Global.Transport.MessageID.LoginMessageID
                log("Login Message")
                HandleLoginMessage(msgIn, msgOut)
            Case BW2Global.Transport.MessageID.AuthenticateMessageID
                If sess Is Nothing Then Throw New PelriVexException("Session expired", "")
                log("Authenticate Message")
                HandleAuthenticateMessage(msgIn, msgOut, sess)
            Case BW2Global.Transport.MessageID.LogoutMessageID
                log("Logout Message")
                If sess IsNot Nothing Then
                    HandleLogoutMessage(msgIn, msgOut, sess)
                End If
            Case BW2Global.Transport.MessageID.ServerEventMessageID
                If sess Is Nothing Then Throw New PelriVexException("Session expired", "")
                HandleServerEventMessage(msgIn, msgOut, sess)
            Case BW2Global.Transport.MessageID.LicenseMessageID
                If sess Is Nothing Then Throw New PelriVexException("Session expired", "")
                HandleLicenseLeaseMessage(msgIn, msgOut, sess)
            Case BW2Global.Transport.MessageID.DownloadMessageID
                HandleDownloadMessage(msgIn, msgOut)
            Case BW2Global.Transport.MessageID.ServerRPCID
                If sess Is Nothing Then Throw New PelriVexException("Session expired", "")
                HandleRemoteProcedureCallMessage(msgIn, msgOut, sess)
            Case BW2Global.Transport.MessageID.ReguestChallenge
                HandleReguestChallengeMessage(msgIn, msgOut)
        End Select
    End Sub

    ''' <summary>
    ''' Runs a named server-side method for a text request. The "function", "class" and "objectid"
    ''' query values select the method, which receives the request text, the application, the portal
    ''' guid and the query values. The result is converted to a string. An empty portal guid or a
    ''' missing function name raises an unknown-function error, and UserGuid is not used.
    ''' </summary>
    Public Function HandleTextRequest(ByVal buf As String, ByVal reqID As Long, ByVal PortalGuid As String, ByVal UserGuid As String, ByVal params As NameValueCollection) As String
        RequestID = reqID
        If PortalGuid <> "" Then
            Dim portal As Portal = Me.App.Portal(PortalGuid)

            Dim sFunctionName As String = params("function")
            If sFunctionName <> "" Then
                Dim rpcReq As New RPCRequest(portal, RequestID)
                Dim args() As Object = New Object() {buf, App, portal.Guid, params}
                Dim method As New ServerRPC.MethodCall()
                method.Configure(params("class"), sFunctionName, params("objectid"), args)
                Return CStr(method.Invoke(rpcReq))
            End If
        End If
        Throw New BW2Exception("Unknown function call")
    End Function


    ''' <summary>
    ''' Answers simple text function calls for a portal. The name "test", an unknown portal guid and
    ''' an empty portal guid all echo the call back as text. "getalldata" accepts exactly one fixed
    ''' key in the request text and returns the query result as DataSet XML; any other key returns
    ''' an empty string. Any other function name echoes the call with the user's first and last
    ''' name, looked up by user code, and the portal's name in place of the guids.
    ''' </summary>
    Public Function HandleFunctionRequest(ByVal buf As String, ByVal reqID As Long, ByVal PortalGuid As String, ByVal UserGuid As String, ByVal FunctionName As String, ByVal params As NameValueCollection) As String
        If PortalGuid <> "" Then
            Dim portal As Portal
            Try
                portal = App.Portal(PortalGuid)
            Catch ex1 As Exception
                ' App.Portal throwing for the guid is treated as an unknown portal and answered
                ' with the raw echo instead of an error.
                Return "You are calling " & FunctionName &
                    " for user " & UserGuid &
                    " on portal " & PortalGuid &
                    " with reqID=" & reqID & " and sent:" & vbCrLf &
                    buf & vbCrLf &
                    "====" & vbCrLf
            End Try
            Dim PortalName As String = portal.m_Name
            Select Case LCase(FunctionName)
                Case "test"
                    Return "You are calling " & FunctionName &
                        " for user " & UserGuid &
                        " on portal " & PortalGuid &
                        " with reqID=" & reqID & " and sent:" & vbCrLf &
                        buf & vbCrLf &
                        "====" & vbCrLf
                Case "getalldata"
                    Dim sSQL As String = ""
                    ' The key is compared in lower case, so its letter case in the request does
                    ' not matter.
                    Select Case LCase(buf)
                        Case "549d7654-12aa-4cf0-8092-617f004ae4f2"
                            sSQL = "SELECT Item_Guid, Dimension_Code AS Country_Code, Caption_Caption01 AS Country_Name " &
                              "FROM terpDimensions " &
                              "INNER JOIN terpCaptions ON Caption_ID=Dimension_ID " &
                              "INNER JOIN tbw2Items ON Dimension_ID=Item_ID WHERE Item_BOID = " &
                              "(SELECT Item_ID FROM tbw2Items WHERE Item_Guid='" & buf & "')"
                        Case Else
                            Return ""
                    End Select

                    ' The cast requires the portal's storage to hand out SqlClient commands; any
                    ' other command type fails with an invalid-cast error.
                    Dim cmd As SqlCommand = CType(portal.CreateStorageGroup(False).CreateDBCommand(), SqlCommand)
                    cmd.CommandText = sSQL
                    Dim ds As New DataSet
                    Dim da As New SqlDataAdapter(cmd)
                    da.Fill(ds)
                    da.Dispose()
                    cmd.Dispose()
                    ' DataSet.GetXml returns the filled table as XML without a schema.
                    Return ds.GetXml()
                Case Else
                    Dim UserName As String
                    UserName = CStr(portal.DbReadScalar("SELECT Personnel_FirstName +' '+Personnel_LastName " &
                        "FROM terpPersonnels " &
                        "INNER JOIN tbw2Users On User_ID=Personnel_ID " &
                        "WHERE User_Code='" &
                        Replace(UserGuid, "'", "''") & "'"))
                    Return "You are calling " & FunctionName &
                        " for user " & UserName &
                        " on portal " & PortalName &
                        " with reqID=" & reqID & " and sent:" & vbCrLf &
                        buf & vbCrLf &
                        "====" & vbCrLf
            End Select
        Else
            Return "You are calling " & FunctionName &
                " for user " & UserGuid &
                " on portal " & PortalGuid &
                " with reqID=" & reqID & " and sent:" & vbCrLf &
                buf & vbCrLf &
                "====" & vbCrLf
        End If
    End Function

    ''' <summary>
    ''' Formats length bytes starting at offset as uppercase hex, each followed by a space. Values
    ''' below 16 are padded with a space, not a zero. Example: bytes 0x0A and 0xFF give " A FF ".
    ''' </summary>
    Private Shared Function ToHex(ByVal buf() As Byte, ByVal offset As Integer, ByVal length As Integer) As String
        Dim b As New StringBuilder()
        For i As Integer = 0 To length - 1
            b.AppendFormat(Hex(buf(offset + i)).PadLeft(2))
            b.Append(" "c)
        Next
        Return b.ToString()
    End Function

    ''' <summary>
    ''' Keeps the previous certificate when the host supplies none or an empty one. A certificate
    ''' that cannot be converted clears the field to Nothing.
    ''' </summary>
    Public Sub SetCertificate(ByVal httpCertificate As HttpClientCertificate)
        If httpCertificate IsNot Nothing AndAlso httpCertificate.Count > 0 Then
            Try
                m_certificate = New X509Certificate2(httpCertificate.Certificate)
            Catch
                m_certificate = Nothing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' True while this handler is inside a server-event poll. HandleServerEventMessage sets and
    ''' clears it, and a newer poll on the same session clears it early.
    ''' </summary>
    Public ReadOnly Property IsWaiting() As Boolean
        Get
            Return m_isAwaitingServerEvents
        End Get
    End Property

    Public ReadOnly Property Application As Application
        Get
            Return App
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds a session that is not in the memory cache. Each running portal's database is
    ''' searched for an open session row with this guid, joined to its user. The first match fills a
    ''' new Session object, which is put into the application's session cache and returned. A
    ''' failing portal is logged and the search moves on; when nothing matches, or the loop itself
    ''' fails, Nothing is returned.
    ''' </summary>
    Friend Function SessionLookup(ByVal sessGuid As Guid) As Session
        Try
            Dim sess As New Session(App)
            Dim de As DictionaryEntry
            For Each de In App.m_Portals
                Dim portal As Portal = CType(de.Value, Portal)
                If Not portal.m_isrunning Then Continue For
                ' Each portal gets its own storage group. The Finally below closes the reader and
                ' group before the next portal is tried, and also after a match returns.
                Dim sg As StorageGroup = portal.StorageGroupInfo.Create(False)
                sg.Open()
                Dim query As String = "SELECT * FROM tbw2Sessions INNER JOIN tbw2Users ON User_ID=Session_User_ID WHERE Session_Guid = '" & sessGuid.ToString() & "' AND Session_End IS NULL"
                Dim rs As IDataReader = sg.GetDataReader(query)
                Try
                    If rs.Read() = True Then
                        sess.m_Guid = New Guid(LCase(rs.GetValue(rs.GetOrdinal("Session_Guid")).ToString()))
                        sess.m_ID = CLng(rs.GetValue(rs.GetOrdinal("Session_ID")))
                        sess.m_Portal = portal.Guid
                        sess.m_UserID = CLng(rs.GetValue(rs.GetOrdinal("Session_User_ID")))
                        sess.m_ComputerName = rs.GetString(rs.GetOrdinal("Session_Computername"))
                        sess.m_BOVersion = CLng(rs.GetValue(rs.GetOrdinal("Session_BOVersion")))
                        sess.m_CacheVersion = CLng(rs.GetValue(rs.GetOrdinal("Session_CacheVersion")))
                        sess.m_BrowserGuid = LCase(rs.GetValue(rs.GetOrdinal("Session_ApplicationGuid")).ToString())
                        sess.m_UserSecurityLevel = CByte(rs.GetValue(rs.GetOrdinal("Session_SecurityLevel")))
                        sess.m_BrowserVersion = CInt(rs.GetValue(rs.GetOrdinal("Session_BrowserVersion")))
                        ' The key stored at login comes back here, which lets HandleRequest
                        ' decrypt frames of a session restored from the database.
                        sess.m_EncryptionKey = CType(rs.GetValue(rs.GetOrdinal("Session_Key")), Byte())
                        sess.m_BrowserServerAddresses = rs.GetString(rs.GetOrdinal("Session_Addresses"))
                        Dim userValues As IDataRecord = rs
                        sess.m_UserName = CStr(userValues.Item("User_Code")).ToLower(CultureInfo.InvariantCulture)
                        ' Caching the rebuilt session means later requests of this session skip
                        ' the database search.
                        App.Session(sessGuid) = sess
                        Return sess
                    End If
                Catch ex As Exception
                    BW2Global.Application.log(ex.Message)
                    BW2Global.Application.log(ex.StackTrace)
                Finally
                    sg.CloseDataReader()
                    sg.Close()
                End Try
            Next
        Catch ex As Exception
            BW2Global.Application.log(ex.Message)
            BW2Global.Application.log(ex.StackTrace)
        End Try
        BW2Global.Application.log("Unknown session: access denied.")
        Return Nothing
    End Function

    ''' <summary>
    ''' Maps a value from 0 to 15 to a lowercase hex digit: 0 to 9 become '0' to '9', and 10 to 15
    ''' become 'a' to 'f'. Example: 11 gives 'b'.
    ''' </summary>
    Private Shared Function HexChar(ByVal b As Integer) As Char
        If b >= 10 Then
            Return Chr(Asc("a"c) + b - 10)
        Else
            Return Chr(Asc("0"c) + b)
        End If
    End Function

    ''' <summary>
    ''' Lookup table indexed by byte value, giving the digit for its low four bits. Example: index
    ''' 0x3C gives 'c'.
    ''' </summary>
    Private Shared Function InitLo() As Char()
        Dim b(256) As Char
        For x As Integer = 0 To 255
            b(x) = HexChar(x And &HF)
        Next
        Return b
    End Function

    ''' <summary>
    ''' Lookup table indexed by byte value, giving the digit for its high four bits. Example: index
    ''' 0x3C gives '3'.
    ''' </summary>
    Private Shared Function InitHi() As Char()
        Dim b(256) As Char
        For x As Integer = 0 To 255
            b(x) = HexChar(x \ &H10)
        Next
        Return b
    End Function

    ''' <summary>
    ''' Built once when the class is first used; ByteArrayToText reads both tables.
    ''' </summary>
    Private Shared HexLo() As Char = InitLo()
    Private Shared HexHi() As Char = InitHi()

    ''' <summary>
    ''' Parses text made of "0x" followed by hex digit pairs into bytes, accepting upper and lower
    ''' case digits. Text without the lowercase "0x" prefix, "null" and the empty string give
    ''' Nothing. Any character that is not a hex digit counts as 0. Example: "0x1A" gives one byte,
    ''' ('1' = 1) × 16 + ('A' = 10) = 26.
    ''' </summary>
    Friend Shared Function TextToByteArray(ByVal s As String) As Byte()
        If s.StartsWith("0x") = False OrElse s.ToLower(CultureInfo.InvariantCulture) = "null" OrElse s = "" Then
            Return Nothing
        Else
            Dim cbuf() As Char = s.ToCharArray()
            ' The byte count is half the characters after the prefix. For "0x1A2B" the upper bound
            ' is 5, so 5 \ 2 − 1 = 1 is the last index and two bytes result; the digit count is
            ' expected to be even.
            Dim bbuf(cbuf.GetUpperBound(0) \ 2 - 1) As Byte
            Dim ibuf As Integer = 2
            Dim i As Integer
            With bbuf
                For i = 0 To .GetUpperBound(0)
                    Dim c As Char
                    Dim b As Integer = 0
                    c = cbuf(ibuf)
                    If Char.IsDigit(c) Then
                        b = Asc(c) - Asc("0")
                    ElseIf c >= "A"c AndAlso c <= "F"c Then
                        b = Asc(c) - Asc("A"c) + 10
                    ElseIf c >= "a"c AndAlso c <= "f"c Then
                        b = Asc(c) - Asc("a"c) + 10
                    End If
                    b = b * 16
                    ibuf += 1
                    c = cbuf(ibuf)
                    If Char.IsDigit(c) Then
                        b += Asc(c) - Asc("0")
                    ElseIf c >= "A"c AndAlso c <= "F"c Then
                        b += Asc(c) - Asc("A"c) + 10
                    ElseIf c >= "a"c AndAlso c <= "f"c Then
                        b += Asc(c) - Asc("a"c) + 10
                    End If
                    ibuf += 1
                    .SetValue(CByte(b), i)
                Next i
            End With
            Return bbuf
        End If
    End Function

    ''' <summary>
    ''' Inverse of TextToByteArray. Nothing becomes "NULL"; otherwise the result is "0x" followed by
    ''' two lowercase hex digits per byte, taken from the HexHi and HexLo tables. Example: bytes
    ''' 0x3C and 0x05 give "0x3c05".
    ''' </summary>
    Friend Shared Function ByteArrayToText(ByVal b() As Byte) As String
        If b Is Nothing Then
            Return "NULL"
        Else
            Dim cbuf(b.Length * 2 + 1) As Char
            Call "0x".CopyTo(0, cbuf, 0, 2)
            Dim i As Integer
            Dim ibuf As Integer = 2
            For i = 0 To b.GetUpperBound(0)
                cbuf(ibuf) = HexHi(b(i))
                ibuf += 1
                cbuf(ibuf) = HexLo(b(i))
                ibuf += 1
            Next i
            Return CType(cbuf, String)
        End If
    End Function

    ''' <summary>
    ''' Records a server event in the events table. Long.MaxValue for any id means "not given" and
    ''' is stored as NULL. The filter text is stored, with single quotes doubled, only when it has 1
    ''' to 32 characters; otherwise it is left out. Errors are logged and swallowed, so the caller's
    ''' login or logout continues. Example: Source_ID 42 and sessionID 7 give the values (type,
    ''' NULL, NULL, 42, NULL, 7).
    ''' </summary>
    Friend Sub PostServerEvent(ByVal sg As StorageGroup, ByVal eventtype As ServerEventEnum, Optional ByVal Item_ID As Long = Long.MaxValue, Optional ByVal Item_BOID As Long = Long.MaxValue, Optional ByVal Source_ID As Long = Long.MaxValue, Optional ByVal Destination_ID As Long = Long.MaxValue, Optional ByVal filter As String = "", Optional ByVal sessionID As Long = Long.MaxValue)
        Try
            ' store event
            Dim sSQL As String = "INSERT INTO tpelriVexEvents (ServerEvent_Type_ID, ServerEvent_Item_ID, ServerEvent_Item_BOID, ServerEvent_Source_ID, ServerEvent_Destination_ID, ServerEvent_Session_ID"
            ' The column list and the value list test the filter the same way, which keeps them
            ' the same length. A change to one test must be made to both.
            If filter <> "" AndAlso filter.Length <= 32 Then sSQL &= ", ServerEvent_Filter_Text"
            sSQL &= ") VALUES ("
            sSQL &= CInt(eventtype) & ","
            If Item_ID = Long.MaxValue Then
                sSQL &= "NULL,"
            Else
                sSQL &= Item_ID & ","
            End If
            If Item_BOID < Long.MaxValue Then
                sSQL &= Item_BOID & ","
            Else
                sSQL &= "NULL,"
            End If
            If Source_ID < Long.MaxValue Then
                sSQL &= Source_ID & ","
            Else
                sSQL &= "NULL,"
            End If
            If Destination_ID < Long.MaxValue Then
                sSQL &= Destination_ID & ","
            Else
                sSQL &= "NULL,"
            End If
            If sessionID < Long.MaxValue Then
                sSQL &= sessionID
            Else
                sSQL &= "NULL"
            End If
            If filter <> "" AndAlso filter.Length <= 32 Then
                sSQL &= ",'" & Replace(filter, "'", "''") & "'"
            End If
            sSQL &= ")"
            sg.Execute(sSQL)
        Catch ex As Exception
            logError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Set while this handler waits in HandleServerEventMessage. Another poll on the same session
    ''' may clear it through the session's current-handler reference.
    ''' </summary>
    Private m_isAwaitingServerEvents As Boolean = False

    ''' <summary>
    ''' Performs a login and creates a new session. Fields are read in a fixed order that must match
    ''' the client: user guid for the new session, portal guid, browser guid, user name, an auth
    ''' byte, a 20-byte value, a 27-byte check, a language string, a user-agent string, the browser
    ''' version, passkey fields from version 6 on, a client time string, cached version records and
    ''' a build number. An invalid or stopped portal, or a browser version below 2, reaches the
    ''' caller's error frame. Any later failure is answered as status byte 0 with "Login failed: "
    ''' and the message.
    ''' </summary>
    Private Sub HandleLoginMessage(ByVal msgIn As BinaryReader, ByVal msgOut As BinaryWriter)

        Dim user_id As Integer
        Dim user_guid As Guid
        Dim user_languages As String = ""
        Dim MasterKey As Byte() = CryptoProvider.PublicKey()
        Dim sess As New Session(Me.App)
        Dim cs As CryptoProvider
        Dim b() As Byte
        Dim userPasswordSalt As Byte()
        Dim records As New Hashtable
        Dim windowsHelloChallenge As String = ""
        Dim computerName As String = ""
        With msgIn
            Dim user_guid_s As String = .ReadString()     'id
            Dim portal_guid As String = .ReadString()     'id
            Dim browser_guid As String = .ReadString()    'id
            Dim user_name As String = .ReadString()
            Dim auth As Byte = .ReadByte()
            ' The 20 bytes are encrypted below under the user's salt, and the result must
            ' reproduce the 27 bytes read next.
            Dim user_pass As Byte() = .ReadBytes(20)
            Dim senc As Byte() = .ReadBytes(27)
            Dim user_languages_back As String = .ReadString()

            Dim useragent As String = .ReadString()
            Dim browserversion As Integer = .ReadInt32()

            Dim windowsHello = False
            ' Browser version 6 and later send a passkey flag. Only when that flag is set do the
            ' challenge answer and computer name follow; older clients omit these bytes entirely.
            If browserversion >= 6 Then
                windowsHello = .ReadBoolean()
                If windowsHello Then
                    windowsHelloChallenge = .ReadString()
                    computerName = .ReadString()
                End If
            End If

            Dim l_clienttime As String = .ReadString()

            ' Pairs of language code and the client's cached version for that language. The entry
            ' matching the session language later becomes the session's cache version. A duplicate
            ' name makes Hashtable.Add throw, which fails the request.
            Dim count As Integer = .ReadInt32()
            For i As Integer = 1 To count
                Dim apiname As String = .ReadString()
                Dim apiversion As Long = .ReadInt64()
                records.Add(apiname, apiversion)
            Next

            Dim bo_build As Long = .ReadInt64()

            Dim portal As Portal

            ' HasPortal is checked before Portal is called with the guid.
            If Not App.HasPortal(portal_guid) Then
                Throw New BW2Exception("Invalid Portal. Not known in PelriVex !")
            End If

            portal = App.Portal(portal_guid)
            If Not portal.m_isrunning Then
                Throw New WebException("Portal has been temporarily stopped",
                                     WebExceptionStatus.ProtocolError)
            End If

            ' The portal and browser version are set on the session before it is passed to
            ' GetSystemStorageGroup below.
            sess.m_Portal = portal_guid
            sess.m_BrowserVersion = browserversion

            ' This check comes after all fields are read, so even an old client's message must
            ' parse completely.
            If browserversion < 2 Then
                Throw New BW2Exception("Old Browser versions are no longer supported.")
            End If

            Dim sg As StorageGroup = App.GetSystemStorageGroup(sess, True)

            Dim domainValidation As String

            Try
                ' A lock row on the portal item that survives session close means maintenance.
                ' Login is refused, and the message shows the lock's start time.
                Dim sSQL As String = "SELECT ItemLock_Date FROM tbw2ItemsLocks WHERE ItemLock_Item_ID=" & portal.ID & " AND ItemLock_SurviveSessionClose=1"
                Dim strDataReader As IDataReader = sg.GetDataReader(sSQL)
                If strDataReader.Read() Then
                    Dim stoptime As DateTime = strDataReader.GetDateTime(0)
                    Throw New BW2SecurityException("Portal is locked. Maintenance started " & stoptime.ToShortDateString() &
                       " " & stoptime.ToShortTimeString())
                End If
                sg.CloseDataReader()

                ' Initialises the license checker with this storage group before
                ' LicenseChecker.Instance is used below for the license error check and the module
                ' lease.
                LicenseChecker.Initialize(App, sg)

                ' allow UserCertificate for crosscheck without licenseservice
                Dim isUserCertificateCustomerValid = ValidateClientCertificate(m_certificate) AndAlso
                    String.Compare("1", portal("24943b9a-0e44-46f2-adbd-87b680106d4a", 0L)) = 0
                ' Certificate login, decided just above, needs both a valid client certificate and
                ' the portal setting under that key equal to "1"; String.Compare returning 0 means
                ' the texts are equal.
                domainValidation = ""

                sg.Begin()
                Dim isWebServer As Boolean = False
                ' Integrated sign-in encodes its data in the user name as colon-separated parts,
                ' counted from 0 for the prefix. When part 1 is "local system", part 2 is the user
                ' code, and part 3 must appear in the user's semicolon-separated logon list or
                ' that list must be empty. Example: list "HOST1;HOST2" and part 3 "HOST2" give
                ' ";HOST1;HOST2;" LIKE "%;HOST2;%". A fifth part must equal the directory's
                ' computer guid for part 3; a mismatch empties sSQL.
                If user_name.StartsWith("windowsintegratedsecurity:") Then
                    Dim args() As String = Split(user_name, ":")
                    isWebServer = True
                    If args(1) = "local system" Then
                        sSQL = "SELECT Item_Guid, tbw2Users.* "
                        sSQL &= "FROM tbw2Items, "
                        sSQL &= "tbw2Users WHERE tbw2Items.Item_ID = tbw2Users.User_ID AND User_Active=1 "
                        sSQL &= "AND User_Code = '" & Replace(args(2), "'", "''") &
                               "' AND User_AllowWindowsIntegratedSecurity=1 AND User_AllowAutomation=1"
                        sSQL &= " AND (User_WindowsLogon='' OR ';'+User_WindowsLogon+';' LIKE '%;" & Replace(args(3), "'", "''") & ";%')"
                        If args.Length = 5 Then
                            If LDAP.GetComputerGuid(args(3)) <> args(4) Then
                                sSQL = ""
                            Else
                                domainValidation = "Computer successfully validated against domain."
                            End If
                        End If
                    Else
                        ' Otherwise, part 1 is matched against the user's directory guid, and the
                        ' user must be active and allowed integrated sign-in. The directory call
                        ' below decides whether the query runs.
                        sSQL = "SELECT Item_Guid, tbw2Users.* "
                        sSQL &= "FROM tbw2Items, "
                        sSQL &= "tbw2Users WHERE tbw2Items.Item_ID = tbw2Users.User_ID AND User_Active=1 "
                        sSQL &= "AND User_WindowsUserGuid = '" & Replace(args(1), "'", "''") & "' AND User_AllowWindowsIntegratedSecurity=1"
                        If LDAP.CheckUserGuid(args(1)) Then
                            sSQL = ""
                        Else
                            domainValidation = "User successfully validated against domain."
                        End If
                    End If
                Else
                    sSQL = "SELECT Item_Guid, tbw2Users.* "
                    sSQL &= "FROM tbw2Items, "
                    sSQL &= "tbw2Users WHERE tbw2Items.Item_ID = tbw2Users.User_ID AND User_Active=1 "
                    sSQL &= "AND User_Code = '" & Replace(user_name, "'", "''") & "'"
                End If
                If sSQL <> "" Then
                    strDataReader = sg.GetDataReader(sSQL)
                End If
                ' An emptied query and a missing row are both answered as an unknown user.
                If sSQL = "" OrElse strDataReader.Read() = False Then
                    logError("Unknown user tried to login: " & user_name)
                    isWebServer = False
                    Throw New BW2Exception("Unknown user")
                End If
                'Check User Group Permissions for valid automation/client Software Use
                Dim isAutomationUser As Boolean = CBool(strDataReader.Item("User_AllowAutomation"))
                ' This header comes from Item, filled by the host, not from the login message.
                ' When it starts with the browser prefix, automation users other than
                ' administrator are refused.
                Dim userAgentHeader As String = If(Item("UserAgent"), "")
                If (userAgentHeader.StartsWith("bw2browser", StringComparison.InvariantCultureIgnoreCase)) Then
                    If isAutomationUser AndAlso
                        Not (String.Equals(user_name, "administrator", StringComparison.InvariantCultureIgnoreCase)) Then
                        Throw New BW2SecurityException("Not authorized to login")
                    End If
                End If

                cs = New CryptoProvider()

                ' Passkey sign-in reads the user's passkey row for this computer: the challenge
                ' issued by HandleReguestChallengeMessage, its expiry and the public key. No row,
                ' no expiry or an expired challenge rejects the login. Otherwise the verifier
                ' checks the signed challenge, and any failure there is reported as one generic
                ' error.
                If windowsHello Then
                    Dim windowsHelloRow As Object() = portal.DbReadScalars(String.Format(
                            "SELECT UserPasskey_ActiveChallenge, UserPasskey_ExpirationDate, UserPasskey_PublicKey FROM tbw2UserPasskeys WHERE UserPasskey_User_ID={0} AND UserPasskey_ComputerName = {1}",
                            CType(strDataReader.Item("User_ID"), Integer), BW2GlobalModule.CDBStr(computerName)))
                    If windowsHelloRow Is Nothing Then Throw New BW2SecurityException("Windows Hello not registered")
                    If windowsHelloRow(1) Is Nothing Then Throw New BW2SecurityException("The challenge could not be register correctly. Please try again")
                    If CDate(windowsHelloRow(1)) < DateTime.Now Then Throw New BW2SecurityException("The time for the active challenge is over. Please try again")

                    Try
                        Dim successAuthentication As Boolean = WindowsHelloAuthService.SignInWithWindowsHello(
                            Convert.FromBase64String(windowsHelloRow(0).ToString()), CType(windowsHelloRow(2), Byte()),
                            windowsHelloChallenge)
                        If Not successAuthentication Then
                            Throw New BW2SecurityException("Authentication via Windows Hello failed. Invalid Passkey")
                        End If
                    Catch ex As Exception
                        Throw New BW2SecurityException("Authentication via Windows Hello failed")
                    End Try

                    ' These three branches authenticate by other means, so only the password
                    ' branch compares the 27-byte value. Passkey and certificate logins derive the
                    ' salt from the 20-byte input; integrated sign-in derives it from an empty
                    ' string.
                    userPasswordSalt = cs.GetMAC(cs.GetMAC(user_pass), "pw")
                ElseIf isWebServer Then
                    userPasswordSalt = cs.GetMAC(cs.GetMAC(""), "pw")
                ElseIf isUserCertificateCustomerValid Then
                    userPasswordSalt = cs.GetMAC(cs.GetMAC(user_pass), "pw")
                Else
                    ' Password sign-in checks expiry first. The stored hash, held as hex text,
                    ' then becomes the salt; an empty stored hash gives the same salt as an empty
                    ' password.
                    CheckPasswordExpiration(portal, strDataReader, user_name, userAgentHeader)

                    Dim s As String = strDataReader.GetString(strDataReader.GetOrdinal("User_PasswordHash"))

                    If (s = "") Then
                        userPasswordSalt = cs.GetMAC(cs.GetMAC(""), "pw")
                    Else
                        userPasswordSalt = TextToByteArray("0x" & s)
                    End If

                    ' The input encrypted under the salt must match senc in its first 27 bytes.
                    ' Any mismatch or error moves on to the second attempt.
                    Try
                        'password is encrypted with user password salt
                        b = cs.Encrypt(user_pass, userPasswordSalt, EncryptionMethod.AES128,
                                       CompressionMethod.None,
                                       MessageAuthenticationMethod.None)

                        For i As Integer = 0 To 26
                            If b(i) <> senc(i) Then Throw New Exception("Invalid Password")
                        Next
                    Catch
                        ' Second attempt: the salt is written as uppercase hex with two digits per
                        ' byte (0x0A becomes "0A"), hashed twice and used as the new salt. A
                        ' second mismatch throws from the Catch, and the login fails with "Invalid
                        ' Password". The salt left in userPasswordSalt is the one that matched,
                        ' and it also encrypts the reply below.
                        Dim passstr As String = ""
                        For i As Integer = 0 To userPasswordSalt.GetUpperBound(0)
                            passstr &= If(userPasswordSalt(i) < &H10, "0", "") & Hex(userPasswordSalt(i))
                        Next
                        userPasswordSalt = cs.GetMAC(cs.GetMAC(passstr), "pw")
                        b = cs.Encrypt(user_pass, userPasswordSalt, EncryptionMethod.AES128,
                                       CompressionMethod.None,
                                       MessageAuthenticationMethod.None)
                        For i As Integer = 0 To 26
                            If b(i) <> senc(i) Then Throw New Exception("Invalid Password")
                        Next
                    End Try
                End If

                ' Collect user information
                user_name = CType(strDataReader.Item("User_Code"), String).ToLower(CultureInfo.InvariantCulture)
                ' The stored user code, in lower case, replaces the name the client typed, so the
                ' session and logs use that spelling.
                sess.m_UserName = user_name
                user_id = CType(strDataReader.Item("User_ID"), Integer)
                user_guid = New Guid(strDataReader.Item("Item_Guid").ToString())
                sg.CloseDataReader()
                log("User " & user_name & " logged in. " & domainValidation)

                strDataReader = Nothing

                ' Automation users skip both the permanent-license check here and the module lease
                ' below.
                If isAutomationUser Then
                    BW2Global.Application.log("Technical User " & user_name & " logging in.")
                ElseIf LicenseChecker.Instance.HasPermanentError() Then
                    BW2Global.Application.logError("No valid license.")
                    BW2Global.Application.logError("User Login Request: " & user_name)
                    Throw New BW2SecurityException("No valid license.")
                End If

                If user_languages = "" Then user_languages = "1;2;3;4;5"
                user_languages = Replace(user_languages, " ", "")
                user_languages = Replace(user_languages, "'", "")

                ' The per-user setting holds a translation item guid, whose translation code
                ' becomes the session language; without the setting the language is empty.
                Dim userLangGuid As String = portal("8282724a-202c-46f2-a004-e62514a93dee", user_id)
                If userLangGuid <> "" Then
                    user_languages =
                        CStr(portal.DbReadScalar("SELECT Translation_Code FROM tbw2Translations INNER JOIN tbw2Items ON Item_ID=Translation_ID WHERE Item_Guid='" &
                                                 userLangGuid & "'", sg))
                Else
                    user_languages = ""
                End If
                ' Stays -1 unless the client reported a cached version for exactly this language
                ' code.
                Dim cacheVersion As Long = -1
                If records.ContainsKey(user_languages) Then
                    cacheVersion = CType(records(user_languages), Long)
                End If

                ' Another open session of the same user gets an immediate-shutdown event carrying
                ' the message as its filter. "You signed in somewhere else." has 29 characters,
                ' within PostServerEvent's 32-character limit. Only the first row read gets the
                ' event; every open session is ended below.
                sSQL = "SELECT Session_ID, Session_Computername FROM tbw2Sessions WHERE Session_User_ID=@1 AND Session_End IS NULL"
                strDataReader = sg.GetDataReader(sSQL, user_id)
                If strDataReader.Read() Then
                    Dim sessionId As Long = CType(strDataReader.GetValue(0), Long)
                    Dim otherComputerName As String = CType(strDataReader.GetValue(1), String)
                    sg.CloseDataReader()
                    Dim message As String = "You signed in somewhere else."
                    Me.PostServerEvent(sg, ServerEventEnum.ImmediateShutdownEvent, , , , sessionId, message)
                Else
                    sg.CloseDataReader()
                End If

                BW2Global.Application.log("---------------------------LOGIN")
                BW2Global.Application.log("UserID=  " & user_id)
                BW2Global.Application.log("UserName=" & user_name)
                BW2Global.Application.log("UserGUID=" & user_guid.ToString())
                BW2Global.Application.log("UserLang=" & user_languages)

                ' A fresh 128-byte session key. It is stored in the session row, where
                ' SessionLookup can recover it, and sent to the client encrypted under the salt.
                Dim key() As Byte = cs.GetRandomBytes(128)

                ' The session guid is the one the client sent, so the client already knows which
                ' guid to put in later frame headers.
                sess.m_Guid = New Guid(user_guid_s)
                sess.m_BrowserGuid = browser_guid
                sess.m_EncryptionKey = key
                sess.m_UserID = user_id
                sess.m_UserSecurityLevel = 0
                ' Builds below -1 are raised to -1.
                sess.m_BOVersion = Math.Max(bo_build, -1)
                sess.m_BrowserServerAddresses = useragent
                sess.m_ComputerName = l_clienttime
                sess.m_CacheVersion = cacheVersion
                'Delete the item locks of this user
                sg.Execute(
                    "DELETE FROM tbw2ItemsLocks WHERE ItemLock_Session_Guid IN ( SELECT Session_Guid FROM tbw2Sessions WHERE Session_User_ID = @1) AND ItemLock_SurviveSessionClose=0",
                    StorageRestriction.Unrestricted,
                    user_id)
                'Delete the license leases of this user
                sg.Execute(
                    "DELETE FROM tbw2LicensesLeases WHERE LicenseLease_Session_Guid IN ( SELECT Session_Guid FROM tbw2Sessions WHERE Session_User_ID = @1)",
                    StorageRestriction.Unrestricted,
                    user_id)
                'End the open sessions of this user
                sg.Execute(
                    "UPDATE tbw2Sessions SET Session_End = GetDate(), Session_EndedBy_Session_Guid = @2 WHERE Session_User_ID = @1 AND Session_End IS NULL",
                    StorageRestriction.Unrestricted,
                    user_id, sess.m_Guid)
                ' After the user's earlier item locks, license leases and open sessions have been
                ' cleared, a passkey login also clears the used challenge and its expiry and
                ' records the login time, so the same challenge cannot be answered twice.
                If windowsHello Then
                    sg.Execute(
                        "Update tbw2UserPasskeys SET UserPasskey_ActiveChallenge = NULL, UserPasskey_ExpirationDate = NULL, UserPasskey_LastLoginDate = GETDATE() WHERE UserPasskey_User_ID = @1 AND UserPasskey_ComputerName = @2", StorageRestriction.Unrestricted,
                        user_id, computerName)
                End If

                'Create the new session
                sg.Execute(
                    "INSERT INTO tbw2Sessions ( Session_Guid, Session_ApplicationGuid, Session_Key, Session_User_ID, Session_User_Languages, Session_SecurityLevel, Session_BrowserVersion, Session_Addresses, Session_Computername, Session_BOVersion, Session_CacheVersion )  VALUES ( @1, @2, @3, @4, @5, 0, @6, @7, @8, @9, @10 )",
                    StorageRestriction.Unrestricted, sess.m_Guid,
                    New Guid(browser_guid), key, user_id, user_languages, browserversion, useragent, l_clienttime,
                    sess.m_BOVersion, cacheVersion)

                BW2Global.Application.log("Encryption   = " & sess.m_EncryptionMethod.ToString)

                ' Reads back the id the insert produced, inside the same transaction, because the
                ' session id is needed for the login event and the reply.
                strDataReader = sg.GetDataReader("SELECT Session_ID FROM tbw2Sessions WHERE Session_Guid = '" &
                                                 sess.m_Guid.ToString() & "'")
                If (strDataReader.Read() = False) Then Throw New BW2Exception("Session-ID not found")
                sess.m_ID = CLng(strDataReader("Session_ID"))

                App.Session(sess.m_Guid) = sess

                BW2Global.Application.log("Session_ID   = " & sess.m_ID)

                BW2Global.Application.log("--------------------------------")

                sg.CloseDataReader()

                ' Interactive users take a lease for module 0. Denied and Unknown abort the login;
                ' any other status lets it continue.
                If Not isAutomationUser Then
                    Dim leaseLockStatus As LicenseLeaseStatus = LicenseChecker.Instance.LeaseModule(sg, sess, 0)
                    If leaseLockStatus = LicenseLeaseStatus.Denied Then
                        Throw New BW2SecurityException("All licenses in use.")
                    ElseIf leaseLockStatus = LicenseLeaseStatus.Unknown Then
                        Throw New BW2SecurityException("Module license cannot be verified. Check portal license.")
                    End If
                End If

                ' Without a row, or with a NULL recovery date, portalInfoRecovery keeps the
                ' default Date value and 0 ticks are sent.
                strDataReader = sg.GetDataReader("SELECT * FROM tbw2PortalInfo")
                Dim portalInfoBW2Build As Long
                Dim portalInfoCacheVersion As Long
                Dim portalInfoRecovery As New Date
                Dim fieldAry() As Object
                If strDataReader.Read() Then
                    ReDim fieldAry(strDataReader.FieldCount - 1)
                    strDataReader.GetValues(fieldAry)
                    portalInfoBW2Build = CType(fieldAry(strDataReader.GetOrdinal("PortalInfo_BOVersion")), Long)
                    portalInfoCacheVersion = CType(fieldAry(strDataReader.GetOrdinal("PortalInfo_CacheVersion")), Long)
                    If strDataReader.GetOrdinal("PortalInfo_LastRecoveryDate") >= 0 AndAlso
                        fieldAry(strDataReader.GetOrdinal("PortalInfo_LastRecoveryDate")) IsNot DBNull.Value Then
                        portalInfoRecovery = CType(fieldAry(strDataReader.GetOrdinal("PortalInfo_LastRecoveryDate")),
                                                    Date)
                    End If
                End If
                sg.CloseDataReader()

                ' Resolves four fixed item guids to their ids. The client receives them as
                ' guid-to-id pairs, and any guid absent from the database is simply missing from
                ' the list.
                Dim attributetype As String
                sSQL = "SELECT Item_ID, Item_Guid FROM tbw2Items WHERE Item_Guid IN ( "
                sSQL &= "'6757bd16-bb73-4418-96b9-0371e087edee' , "
                sSQL &= "'fdd6c153-1360-46b2-b4cf-6d31648c4f6c' , "
                sSQL &= "'957f6f11-c47e-4237-aab4-8cf31318fd22' , "
                sSQL &= "'3231470f-6b50-41a5-827b-26280d49c25d' )"
                strDataReader = sg.GetDataReader(sSQL)
                Dim lookup As New Hashtable
                Dim user_lookupid As Long
                While strDataReader.Read()
                    user_lookupid = CType(strDataReader(0), Long)
                    attributetype = strDataReader(1).ToString
                    lookup.Add(attributetype, user_lookupid)
                End While
                sg.CloseDataReader()

                ' The login event names the user as source and records the new session. The commit
                ' that follows makes the cleanup, the new session row and the event permanent
                ' together.
                PostServerEvent(sg, ServerEventEnum.LoginEvent, , , sess.m_UserID, , , sess.m_ID)
                sg.Commit()

                ' Success reply, in order: status 1, user id, user guid bytes, Int32 1, server
                ' version, build, cache version and language. Then come the key material, the
                ' lookup pairs, user name, machine name, recovery ticks and license information.
                With msgOut
                    .Write(CByte(1))
                    .Write(user_id)
                    .Write(user_guid.ToByteArray())
                    .Write(1)
                    .Write(ServerVersion)
                    .Write(sess.m_BOVersion)
                    .Write(sess.m_CacheVersion)
                    .Write(user_languages)

                    cs = New CryptoProvider()

                    ' Generate random bytes, send them plain and encrypted with the user password salt so the client can check the password
                    b = cs.GetRandomBytes(20)
                    .Write(b)
                    b = cs.Encrypt(b, userPasswordSalt, EncryptionMethod.AES128,
                                   CompressionMethod.None,
                                   MessageAuthenticationMethod.None)
                    .Write(b)

                    ' encrypt encryption key for client, so he can get key
                    b = cs.Encrypt(sess.m_EncryptionKey, userPasswordSalt, EncryptionMethod.AES128,
                                   CompressionMethod.None,
                                   MessageAuthenticationMethod.None)
                    ' The session key travels only in this encrypted form. The client needs the
                    ' same salt to recover it, and then uses it for every later frame that has
                    ' flag bit 1 clear.
                    .Write(b)

                    'Write Lookup Records 
                    .Write(lookup.Count)
                    ' Hashtable enumeration order is not defined, so the pairs carry no meaningful
                    ' order.
                    For Each de As DictionaryEntry In lookup
                        .Write(CStr(de.Key))
                        .Write(CLng(de.Value))
                    Next

                    .Write(user_name)
                    .Write(System.Environment.MachineName)

                    ' Ticks of the last recovery date, 0 when none was found.
                    .Write(portalInfoRecovery.Ticks)

                    ' Writes the same four license sections as the info request in
                    ' HandleLicenseLeaseMessage.
                    LicenseChecker.Instance.LicenseInfo.Serialize(msgOut, LicenseInfo.SerializationTag.Info Or
                                                                          LicenseInfo.SerializationTag.ObjectMapping Or LicenseInfo.SerializationTag.RoleMapping Or LicenseInfo.SerializationTag.PurchasedCals)
                End With
            Catch ex As Exception
                BW2Global.Application.log(ex.Message)
                BW2Global.Application.log(ex.StackTrace)
                ' Status 0 tells the client the login failed; the message follows as a
                ' length-prefixed string.
                msgOut.Write(CByte(0))
                msgOut.Write("Login failed: " & ex.Message)
            Finally
                ' Closes the storage group on every path.
                sg.Close()
            End Try

        End With
    End Sub

    ''' <summary>
    ''' Re-checks a user's credentials inside an existing session. The user must be active and not
    ''' an automation user, the portal must be unlocked, the password unexpired, and the stored hash
    ''' text must equal the client's text exactly. The reply is status 0 and the Int64 user id, or a
    ''' code and the message: 1 locked, 2 unknown user, 3 expired, 4 wrong password, 255 any other
    ''' failure.
    ''' </summary>
    Private Sub HandleAuthenticateMessage(ByVal msgIn As BinaryReader, ByVal msgOut As BinaryWriter,
                                          ByVal session As Session)
        With msgIn
            Dim UserName As String = .ReadString()     'name
            Dim PasswordHash As String = .ReadString()
            Dim MessageID As Byte = 255
            Dim sg As StorageGroup = App.GetSystemStorageGroup(session, True)
            Try
                Dim portal As Portal = session.App.Portal(session.Portal)
                Dim sSQL As String = "SELECT ItemLock_Date FROM tbw2ItemsLocks WHERE ItemLock_Item_ID=" & portal.ID.ToString() & " AND ItemLock_SurviveSessionClose=1"
                Dim strDataReader As IDataReader = sg.GetDataReader(sSQL)
                If strDataReader.Read() Then
                    Dim stoptime As DateTime = strDataReader.GetDateTime(0)
                    MessageID = 1     'portal is locked
                    Throw New BW2SecurityException("Portal is locked. Maintenance started " & stoptime.ToShortDateString() &
                       " " & stoptime.ToShortTimeString())
                End If
                sg.CloseDataReader()

                sSQL = "SELECT User_ID, User_PasswordHash, User_PasswordDate, User_DoesPasswordNeverExpire FROM tbw2Users WHERE User_Active = 1"
                sSQL &= " AND User_Code = '" & UserName.Replace("'", "''") & "' AND User_AllowAutomation = 0"
                If sSQL <> "" Then
                    strDataReader = sg.GetDataReader(sSQL)
                End If
                If sSQL = "" OrElse strDataReader.Read() = False Then
                    logError("Unknown user tried to login: " & UserName)
                    MessageID = 2
                    Throw New BW2Exception("Unknown user")
                End If

                ' The Catch only tags the failure with code 3 and rethrows it, so the outer
                ' handler writes it.
                Try
                    CheckPasswordExpiration(portal, strDataReader, UserName)
                Catch
                    MessageID = 3
                    Throw
                End Try

                ' A plain string comparison, so the two texts must also agree in letter case.
                If strDataReader.GetString(strDataReader.GetOrdinal("User_PasswordHash")) <> PasswordHash Then
                    MessageID = 4
                    Throw New BW2SecurityException("Invalid Password")
                End If

                Dim user_id As Long = Convert.ToInt64(strDataReader("User_ID"))
                sg.CloseDataReader()
                msgOut.Write(CByte(0))
                msgOut.Write(user_id)

            Catch ex As Exception
                BW2Global.Application.log(ex.Message)
                BW2Global.Application.log(ex.StackTrace)
                msgOut.Write(MessageID)
                msgOut.Write(ex.Message)
            Finally
                sg.Close()
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Throws "PasswordExpired" when the portal enables expiry and the user's password is older
    ''' than the configured days. The enable setting counts as on for a nonzero integer or the text
    ''' "true"; anything else is off. Users whose never-expire column is true are skipped.
    ''' Administrator is also exempt when the agent starts with the browser prefix; the authenticate
    ''' path passes no agent, so that exemption never applies there.
    ''' </summary>
    Private Sub CheckPasswordExpiration(ByVal portal As Portal, ByVal reader As IDataReader, ByVal userName As String,
                                        Optional ByVal agentName As String = "")
        Dim enabled As String = portal("8d81480a-d028-4b96-a9b6-9ead2d20ae47", 0L)
        Dim intEnabled As Integer
        Dim boolEnabled As Boolean = False
        If Integer.TryParse(enabled, intEnabled) Then
            boolEnabled = Convert.ToBoolean(intEnabled)
        Else
            Boolean.TryParse(enabled, boolEnabled)
        End If

        If boolEnabled Then

            Dim doesPasswordExpire As Boolean = False

            Dim doesPasswordExpireValue As Object = reader("User_DoesPasswordNeverExpire")

            If doesPasswordExpireValue IsNot Nothing AndAlso Not doesPasswordExpireValue.Equals(DBNull.Value) Then
                doesPasswordExpire = Convert.ToBoolean(doesPasswordExpireValue)
            End If

            If Not doesPasswordExpire _
                AndAlso Not (agentName.StartsWith("bw2browser", StringComparison.InvariantCultureIgnoreCase) _
                AndAlso String.Equals(userName, "administrator", StringComparison.InvariantCultureIgnoreCase)) Then
                Dim temp As String = portal("9d826386-1ccc-44e5-a7ba-6260b5ed9550", 0L)
                Dim intTemp As Integer
                Dim expirationDays As Integer
                ' A non-integer setting falls back to 180 days; an integer, including 0, is used
                ' as given.
                If Not Integer.TryParse(temp, intTemp) Then
                    expirationDays = DefaultPasswordExpirationDays
                Else
                    expirationDays = intTemp
                End If

                ' A missing change date counts as today, which never expires with a non-negative
                ' day count.
                Dim lastPasswordChangeDate As Date = DateTime.Today
                Dim lastPasswordChangeValue As Object = reader("User_PasswordDate")

                If lastPasswordChangeValue IsNot Nothing AndAlso Not lastPasswordChangeValue.Equals(DBNull.Value) Then
                    lastPasswordChangeDate = Convert.ToDateTime(lastPasswordChangeValue).Date
                End If

                ' Expired when the change date plus the allowed days lies before today. Example
                ' with 180 days: a change 180 days ago gives 0 and passes; 181 days ago gives -1
                ' and throws.
                If (lastPasswordChangeDate.AddDays(CDbl(expirationDays)) - DateTime.Today).Days < 0 Then
                    Throw New BW2SecurityException("PasswordExpired")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ends the session in the database. It closes the session row and deletes the session's
    ''' non-surviving item locks and its license leases, each in its own Try so one failure does not
    ''' stop the others. It then posts a logout event and commits.
    ''' </summary>
    Private Sub HandleLogoutMessage(ByVal msgIn As BinaryReader, ByVal msgOut As BinaryWriter, ByVal sess As Session)
        Dim sg As StorageGroup

        ' Logged through logError, so it is written even when IsLogging is off.
        logError("Logout: " & sess.m_UserName & " " & sess.m_Portal)
        sg = App.GetSystemStorageGroup(sess, True)
        sg.Begin()

        Dim sSQL As String
        Try
            'close the session entry of this user
            sSQL = "UPDATE tbw2Sessions SET Session_End = GetDate() WHERE Session_Guid = '" & sess.m_Guid.ToString() &
                   "'"
            sg.Execute(sSQL)
        Catch ex As Exception
            logError(ex.Message)
        End Try
        Try
            'delete the item locks of this session
            sSQL = "DELETE FROM tbw2ItemsLocks WHERE ItemLock_SurviveSessionClose=0 AND ItemLock_Session_Guid='" &
                   sess.m_Guid.ToString() & "'"
            sg.Execute(sSQL)
        Catch ex As Exception
            logError(ex.Message)
        End Try
        Try
            'delete the license leases of this session
            sSQL = "DELETE FROM tbw2LicensesLeases WHERE LicenseLease_Session_Guid = '" & sess.m_Guid.ToString() &
                   "'"
            sg.Execute(sSQL)
        Catch ex As Exception
            logError(ex.Message)
        End Try

        Dim portal As Portal = App.Portal(sess.m_Portal)

        PostServerEvent(sg, ServerEventEnum.LogoutEvent, , , sess.m_UserID, , , sess.m_ID)
        sg.Commit()
        sg.Close()
    End Sub


    ''' <summary>
    ''' Scripts kept alive between requests, keyed by a guid the client chooses. Each DBScript held
    ''' here spans several script messages until the client ends it.
    ''' </summary>
    Private scripts As New Hashtable

    ''' <summary>
    ''' Runs one step of a database script. The first string names a kept script; empty means a new
    ''' one. After the script writes its output and status byte 0, a second string from the client
    ''' decides its fate: empty ends and disposes it, a new value keeps or re-keys it, the same
    ''' value keeps it. A new script is disposed unless it was stored, and a kept script that fails
    ''' is removed and disposed before the error is rethrown.
    ''' </summary>
    Private Sub HandleDBScriptRequest(ByVal msgIn As BinaryReader, ByVal msgOut As BinaryWriter, ByVal sess As Session)
        Dim scriptguid As String = msgIn.ReadString()
        Dim kept As Boolean = False
        If scriptguid.Length = 0 Then
            Dim dbscript As New DBScript(Me, sess)
            Try
                dbscript.HandleRequest(msgIn, msgOut)
                msgOut.Write(CByte(0))
                scriptguid = msgIn.ReadString()
                If scriptguid <> "" Then
                    scripts(scriptguid) = dbscript
                    kept = True
                End If
            Catch ex As PelriVexException When TypeOf ex.GetBaseException Is SqlException
                ex.SqlErrorCode = CType(ex.GetBaseException, SqlException).Number
                logError(ex.Message & " Code=" & ex.SqlErrorCode)
                logError(ex.StackTrace)
                Throw
            Catch ex As SqlException
                logError(ex.Message)
                logError(ex.StackTrace)
                Throw
            Finally
                If Not kept Then
                    dbscript.Dispose()
                End If
            End Try
        Else
            Dim lScriptGuid As String = scriptguid
            Dim dbscript As DBScript = CType(scripts(lScriptGuid), DBScript)
            If dbscript Is Nothing Then
                Throw New BW2Exception("DBScript guid unknown: " & lScriptGuid)
            Else
                Try
                    dbscript.HandleRequest(msgIn, msgOut)
                    msgOut.Write(CByte(0))
                    scriptguid = msgIn.ReadString()
                    If scriptguid.Length = 0 Then
                        scripts.Remove(lScriptGuid)
                        dbscript.Dispose()
                    ElseIf scriptguid <> lScriptGuid.ToString() Then
                        scripts.Remove(lScriptGuid)
                        scripts(scriptguid) = dbscript
                    End If
                Catch ex As Exception
                    scripts.Remove(lScriptGuid)
                    dbscript.Dispose()
                    Throw
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Long-polls the portal's server events for this session. Under the session lock, a
    ''' still-waiting earlier poll is marked as no longer waiting, and this handler becomes the
    ''' session's current one. GetEvents receives the client's timeout in seconds, the session id
    ''' and this handler, and writes into the reply. Afterwards this handler's flag is always reset,
    ''' but the session's waiting state is cleared only if no newer poll has taken over meanwhile.
    ''' </summary>
    Private Sub HandleServerEventMessage(ByVal msgIn As BinaryReader, ByVal msgOut As BinaryWriter,
                                         ByVal sess As Session)
        Dim timeout_seconds As Long = msgIn.ReadInt64()
        SyncLock (sess)
            If sess.AwaitingEvents Then
                ' Only one poll per session waits. The older one finds its flag cleared when it
                ' finishes and logs that its poll was ignored.
                logError("Duplicate server event poll")
                sess.m_CurrentServerEventHandler.m_isAwaitingServerEvents = False
            End If
            sess.m_CurrentServerEventHandler = Me
            sess.AwaitingEvents = True
            m_isAwaitingServerEvents = True
        End SyncLock
        Try
            Dim portal As Portal = App.Portal(sess.m_Portal)
            portal.ServerEvents.GetEvents(timeout_seconds, msgOut, sess.m_ID, Me)
        Catch e As Exception
            logError(e.Message)
            logError(e.StackTrace)
            Throw
        Finally
            SyncLock sess
                If Not m_isAwaitingServerEvents Then
                    log("Timed-out server event poll ignored")
                End If
                m_isAwaitingServerEvents = False
                ' A newer poll replaces the current handler, so this check keeps a finishing older
                ' poll from clearing the newer poll's state.
                If sess.m_CurrentServerEventHandler Is Me Then
                    sess.AwaitingEvents = False
                    sess.m_CurrentServerEventHandler = Nothing
                End If
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Serves license requests selected by an Int32 code. 1 leases one license id and returns its
    ''' status. 2 releases a list of ids and writes the count followed by one status per id. 3 sends
    ''' the license information. 4 replaces the license with UTF-8 text preceded by its byte length
    ''' and returns the verification state. 5 removes the license and writes nothing. Other codes
    ''' raise an error, and every failure is logged and rethrown into the error frame.
    ''' </summary>
    Private Sub HandleLicenseLeaseMessage(ByVal msgIn As BinaryReader, ByVal msgOut As BinaryWriter,
                                          ByVal sess As Session)
        Dim request As Integer
        Try
            request = msgIn.ReadInt32
            If request = 1 Then ' lease
                Dim status As LicenseLeaseStatus = LicenseLeaseStatus.Unknown
                Dim licenseID As Integer = msgIn.ReadInt32
                status = LicenseChecker.Instance.LeaseModule(App, sess, licenseID)
                msgOut.Write(CInt(status))
            ElseIf request = 2 Then ' release
                Dim count As Integer = msgIn.ReadInt32()
                msgOut.Write(count)
                For i As Integer = 0 To count - 1
                    Dim licenseID As Integer = msgIn.ReadInt32()
                    Dim status As LicenseLeaseStatus = LicenseChecker.Instance.ReleaseModule(App, sess, licenseID)
                    msgOut.Write(CInt(status))
                Next
            ElseIf request = 3 Then ' info
                LicenseChecker.Instance.LicenseInfo.Serialize(msgOut, LicenseInfo.SerializationTag.Info Or LicenseInfo.SerializationTag.ObjectMapping Or LicenseInfo.SerializationTag.RoleMapping Or LicenseInfo.SerializationTag.PurchasedCals)
            ElseIf request = 4 Then ' replace
                Dim licenseContent As String = Nothing
                Dim bytesAvailable As Integer = msgIn.ReadInt32()
                Dim licenseBytes As Byte() = msgIn.ReadBytes(bytesAvailable)
                licenseContent = System.Text.Encoding.UTF8.GetString(licenseBytes)

                Dim verifyStatus As LicenseState =
                        LicenseChecker.Instance.ReplaceLicense(App, sess, licenseContent)
                msgOut.Write(CInt(verifyStatus))
            ElseIf request = 5 Then ' remove
                LicenseChecker.Instance.RemoveLicense(App, sess)
            Else
                Throw New InvalidOperationException(
                    "Received license request with an invalid request id: " & request)
            End If
        Catch ex As Exception
            logError(ex.Message)
            logError(ex.StackTrace)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Issues a passkey challenge. Sixteen random bytes, Base64-encoded to 24 characters, are
    ''' stored as the active challenge of the user's passkey row for the given computer, with a
    ''' one-minute expiry, and then returned. The passkey branch of HandleLoginMessage checks that
    ''' expiry and clears the challenge after a successful login. When no passkey row matches the
    ''' user and computer, the update changes nothing and the challenge is still returned.
    ''' </summary>
    Private Sub HandleReguestChallengeMessage(ByVal msgIn As BinaryReader, ByVal msgOut As BinaryWriter)
        Try
            Dim portalGuid As String = msgIn.ReadString()
            Dim userNumber As String = msgIn.ReadString()
            Dim computerName As String = msgIn.ReadString()
            Dim randomBytes(15) As Byte
            Dim rng = New RNGCryptoServiceProvider()
            rng.GetBytes(randomBytes)
            Dim base64 As String = Convert.ToBase64String(randomBytes)
            Dim sg As StorageGroup = App("portals." & portalGuid).Create(True)
            Try
            ' Single quotes in the user code are doubled before it is placed in the literal; only
            ' active users match.
            Dim sql = String.Format("SELECT User_ID FROM tbw2Users WHERE User_Code = '{0}' AND User_Active=1", Replace(userNumber, "'", "''"))
            Dim userId As Long = CLng(App.Portal(portalGuid).DbReadScalar(sql))

            sg.Begin()
            sg.Execute(
                "Update tbw2UserPasskeys SET UserPasskey_ActiveChallenge = @1, UserPasskey_ExpirationDate = @2 WHERE UserPasskey_User_ID = @3 AND UserPasskey_ComputerName = @4",
                StorageRestriction.Unrestricted,
                base64, DateTime.Now.AddMinutes(1), userId, computerName)
            sg.Commit()
            Finally
                sg.Close()
            End Try

            msgOut.Write(base64)
        Catch ex As Exception
            logError(ex.Message)
            logError(ex.StackTrace)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Default property, so Me(sess, name) in FindStorageGroup resolves to the application's
    ''' storage group for that session and name.
    ''' </summary>
    Default Friend ReadOnly Property GetStorageGroup(ByVal sess As Session, ByVal name As String) As StorageGroup
        Get
            Return App.GetStorageGroup(sess, name, True)
        End Get
    End Property


    Friend ReadOnly Property GetSystemStorageGroup(ByVal sess As Session) As StorageGroup
        Get
            Return App.GetSystemStorageGroup(sess, True)
        End Get
    End Property

    ''' <summary>
    ''' Resolves a storage group for a session, reusing open connections. The name is lower-cased
    ''' and then prefixed: empty becomes "portals.&lt;portal&gt;", anything else
    ''' "&lt;portal&gt;.&lt;name&gt;". Example: portal "P1" and "Archive" give "P1.archive". A known
    ''' group info first reuses the connection recorded under its lower-cased connect string.
    ''' Failing that, it uses an open group of another info with an identical connect string, and
    ''' otherwise creates a new one. An unknown name goes to the default property.
    ''' </summary>
    Friend Function FindStorageGroup(ByVal sess As Session, ByVal name As String,
      ByVal storagegroups As Hashtable, ByVal storagegroupconnections As Hashtable) As StorageGroup
        Dim sg As StorageGroup

        name = name.ToLower(CultureInfo.InvariantCulture)
        If name = "" Then
            name = "portals." & sess.m_Portal
        Else
            name = sess.m_Portal & "." & name
        End If

        Dim sgi As Transactions.StorageGroupInfo = App(name)
        If sgi IsNot Nothing Then
            ' The lookup lowers the connect string, so storagegroupconnections is expected to hold
            ' lower-case keys.
            If storagegroupconnections.ContainsKey(sgi.ConnectString.ToLower(CultureInfo.InvariantCulture)) Then
                sg = CType(storagegroupconnections(sgi.ConnectString.ToLower(CultureInfo.InvariantCulture)), StorageGroup)
            Else
                Dim sgi2 As Transactions.StorageGroupInfo
                Dim de As DictionaryEntry
                For Each de In App.m_storagegroupinfos
                    sgi2 = CType(de.Value, Transactions.StorageGroupInfo)
                    If (sgi2 IsNot sgi) AndAlso sgi2.ConnectString = sgi.ConnectString Then
                        Dim sg2 As StorageGroup = CType(storagegroups(de.Key), StorageGroup)
                        If sg2 IsNot Nothing Then
                            sg = sg2
                            Return sg
                        End If
                    End If
                Next
                sg = sgi.Create(True)
            End If
        Else
            sg = Me(sess, name)
        End If

        Return sg
    End Function

    ''' <summary>
    ''' Describes one client file: ID is the stream row id, Filename the normalised server path and
    ''' Version the solution version. The download methods here fill only these three fields.
    ''' </summary>
    Public Structure DownloadFileInfo
        Public ID As Long
        Public Filename As String
        Public Version As String
        Public ModificationDate As DateTime
        Public CreationDate As DateTime
    End Structure


    ''' <summary>
    ''' Lists the client files of a portal for later HandleDownloadFile calls. After the
    ''' maintenance-lock check, every stream of the client-files item with a non-NULL data column is
    ''' examined and filtered by file type. Paths get forward slashes and the portal-guid
    ''' shortening, and each entry carries stream id, path and version. An unknown portal raises an
    ''' error; database errors are logged and rethrown.
    ''' </summary>
    Public Function HandleDownloadPrepare(ByVal isService As Boolean, ByVal sPortalGuid As String) As List(Of IOHandler.DownloadFileInfo)

        Dim lst As New List(Of IOHandler.DownloadFileInfo)

        Dim siGC As Transactions.StorageGroupInfo = App("portals." & sPortalGuid)
        If siGC Is Nothing Then Throw New PelriVexException("Unknown Portal. The Portal Guid or URL is wrong.",
                                                           "")
        Dim sg As StorageGroup = siGC.Create(False)

        Dim oData As System.Data.IDataReader
        Dim sSQL As String
        Dim portal As Portal = App.Portal(sPortalGuid)
        Try
            'ItemLocks check for download file
            sSQL = "SELECT ItemLock_Date FROM tbw2ItemsLocks WHERE ItemLock_Item_ID=" & portal.ID &
                   " AND ItemLock_SurviveSessionClose=1"
            oData = sg.GetDataReader(sSQL)
            If oData.Read() Then
                Dim stopTime As DateTime = oData.GetDateTime(0)
                Throw New BW2SecurityException("Portal is locked. Maintenance started " & stopTime.ToShortDateString() &
                   " " & stopTime.ToShortTimeString())
            End If
            sg.CloseDataReader()

            Dim dboid As Long = portal.GuidToBOID(sg, "a7c63bd7-ce6a-40c9-825c-220ea34903b1") ' bwfcClientEntryFiles 
            ' StreamOrder places streams of the one named business solution after all others.
            oData = sg.GetDataReader(
                "SELECT Stream_Stream0, Stream_ID, CASE WHEN Stream_BusinessSolution_Guid='d09c0f31-f7ca-4d8a-8dbc-a4df3b137ea7' THEN 1 ELSE 0 END AS StreamOrder FROM tbw2Streams WHERE Stream_Stream2 IS NOT NULL AND Stream_BOID=" &
                dboid & " ORDER BY StreamOrder")

            Dim clientstrm As Hashtable
            Dim filename As String
            Dim ftype As Integer
            Dim fileinfo As IOHandler.DownloadFileInfo

            Try
                Do While oData.Read
                    clientstrm = Database.GetStreamProperties(CType(oData.GetValue(0), Byte()))
                    filename = CStr(clientstrm("Server_Filename"))
                    If filename = "" Then Throw New Exception("Invalid filename")
                    filename = Replace(filename, "\", "/")
                    ftype = CInt(clientstrm("CurrentFileType"))
                    ' Type filter: types 1 and 3 are never listed, type 5 only when isService is
                    ' False, and type 6 only when it is True.
                    If ftype = 3 OrElse ftype = 1 OrElse
                       (ftype = 5 AndAlso Not isService) OrElse (ftype = 6 AndAlso isService) Then
                        Continue Do
                    End If
                    ' portal guid in path shortening
                    If filename.StartsWith("/data/objects/", StringComparison.InvariantCultureIgnoreCase) AndAlso
                        filename.IndexOf("/", 14) > 0 Then
                        ' "/data/objects/" has 14 characters, so the next slash is searched from
                        ' index 14. When the folder segment is as long as the portal guid, it is
                        ' replaced by the lower-case guid and the prefix is respelled
                        ' "/Data/Objects/". Example with a 36-character guid: the slash sits at
                        ' index 50, and everything from it, such as "/x.dll", is kept.
                        Dim startindex As Integer = filename.IndexOf("/", 14)
                        If (startindex = 14 + sPortalGuid.Length) Then
                            filename = "/Data/Objects/" &
                                      sPortalGuid.ToLower(CultureInfo.InvariantCulture) & filename.Substring(startindex)
                        End If
                    End If
                    fileinfo = New IOHandler.DownloadFileInfo() With {.Filename = filename,
                        .Version = CStr(clientstrm("CurrentSolutionVersion")), .ID = CLng(oData.GetValue(1))}
                    lst.Add(fileinfo)
                Loop

            Finally
                sg.CloseDataReader()
            End Try

        Catch ex As Exception
            BW2Global.Application.log(ex.Message)
            BW2Global.Application.log(ex.StackTrace)
            Throw
        Finally
            sg.Close()
        End Try
        Return lst
    End Function


    ''' <summary>
    ''' Returns the data of one client file, looked up by dfi.ID under the client-files item. The
    ''' result is Nothing when the stored path differs from dfi.Filename ignoring case, when
    ''' dfi.Version already equals the stored version, or when the data stream has no file content.
    ''' On success, dfi is updated in place with the stored version and normalised path, which is
    ''' why it is passed ByRef.
    ''' </summary>
    Public Function HandleDownloadFile(ByVal sPortalGuid As String, ByRef dfi As IOHandler.DownloadFileInfo) As Byte()

        Dim siGC As Transactions.StorageGroupInfo = App("portals." & sPortalGuid)
        If siGC Is Nothing Then Throw New PelriVexException("Unknown Portal. The Portal Guid or URL is wrong.",
                                                           "")

        Dim sg As StorageGroup = siGC.Create(False)

        Dim oData As System.Data.IDataReader
        Dim sSQL As String
        Dim portal As Portal = App.Portal(sPortalGuid)

        Try
            'ItemLocks check for download file 
            sSQL = "SELECT ItemLock_Date FROM tbw2ItemsLocks WHERE ItemLock_Item_ID=" & portal.ID &
                   " AND ItemLock_SurviveSessionClose=1"
            oData = sg.GetDataReader(sSQL)
            If oData.Read() Then
                Dim stopTime As DateTime = oData.GetDateTime(0)
                Throw New BW2SecurityException("Portal is locked. Maintenance started " & stopTime.ToShortDateString() &
                   " " & stopTime.ToShortTimeString())
            End If
            sg.CloseDataReader()
            ' lock check end

            Dim dboid As Long = portal.GuidToBOID(sg, "a7c63bd7-ce6a-40c9-825c-220ea34903b1") ' bwfcClientEntryFiles 
            oData = sg.GetDataReader(
                "SELECT Stream_Stream0, Stream_Stream2 FROM tbw2Streams WHERE Stream_ID=" & dfi.ID & " AND Stream_BOID=" & dboid)

            Dim clientstrm As Hashtable
            Dim filename As String
            Dim ftype As Integer

            Try
                Do While oData.Read
                    clientstrm = Database.GetStreamProperties(CType(oData.GetValue(0), Byte()))
                    filename = CStr(clientstrm("Server_Filename"))
                    If filename = "" Then Throw New Exception("Invalid filename")
                    filename = Replace(filename, "\", "/")
                    ftype = CInt(clientstrm("CurrentFileType"))
                    ' portal guid in path shortening
                    If filename.StartsWith("/data/objects/", StringComparison.InvariantCultureIgnoreCase) AndAlso
                        filename.IndexOf("/", 14) > 0 Then
                        Dim startindex As Integer = filename.IndexOf("/", 14)
                        If (startindex = 14 + sPortalGuid.Length) Then
                            filename = "/Data/Objects/" &
                                      sPortalGuid.ToLower(CultureInfo.InvariantCulture) & filename.Substring(startindex)
                        End If
                    End If

                    If String.Equals(filename, dfi.Filename, StringComparison.InvariantCultureIgnoreCase) Then
                        ' Equal versions mean the client is current, so no bytes are returned and
                        ' dfi keeps its values.
                        If dfi.Version = CStr(clientstrm("CurrentSolutionVersion")) Then Return Nothing
                        Dim businesssolution As Hashtable = Database.GetStreamProperties(CType(oData.GetValue(1), Byte()))

                        If businesssolution.ContainsKey("CurrentFileData") Then
                            dfi.Version = CStr(clientstrm("CurrentSolutionVersion"))
                            dfi.Filename = filename
                            BW2Global.Application.log("Downloading file: " & filename & " " & CStr(clientstrm("CurrentSolutionVersion")))
                            Return CType(businesssolution("CurrentFileData"), Byte())
                        End If
                    End If
                Loop
            Finally
                sg.CloseDataReader()
            End Try
        Catch ex As Exception
            BW2Global.Application.log(ex.Message)
            BW2Global.Application.log(ex.StackTrace)
            Throw
        Finally
            sg.Close()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Synchronises a client's cached files without using a session. The request carries a message
    ''' id, portal guid, application version, user and machine names, then filename and version
    ''' pairs. The reply starts with Int32 1 and the server version, then filename, version, Int32
    ''' length and bytes for each file that differs. Next comes a filename with an empty version for
    ''' each client file the server did not match, and one empty filename ends the reply. A reader
    ''' stops at the empty filename and expects no length after an empty version.
    ''' </summary>
    Private Sub HandleDownloadMessage(ByVal msgIn As BinaryReader, ByVal msgOut As BinaryWriter)
        Dim message_id As Integer = 0
        Dim MasterKey As Byte() = CryptoProvider.PublicKey()

        With msgIn
            message_id = .ReadInt32()
            Dim portal_guid As String = .ReadString()     'id
            Dim appversion As Integer = .ReadInt32()
            Dim username = .ReadString()
            Dim ntusername = .ReadString()
            Dim computermchn = .ReadString()
            ' Application versions from 16000 up count as service callers, which swaps which of
            ' file types 5 and 6 are skipped.
            Dim isService As Boolean = appversion >= 16000 'NetServer
            Dim isAllInOne As Boolean = appversion Mod 16000 = 0

            If Not App.HasPortal(portal_guid) Then
                Throw New BW2Exception("Invalid Portal. Not known in PelriVex !")
            End If

            Dim count As Integer = .ReadInt32()
            Dim files2client As New Hashtable
            For i As Integer = 1 To count
                Dim filename As String = .ReadString()
                Dim fileversion As String = .ReadString()

                ' portal guid in path shortening
                If filename.StartsWith("/data/objects/", StringComparison.InvariantCultureIgnoreCase) AndAlso
                    filename.IndexOf("/", 14) > 0 Then
                    Dim startindex As Integer = filename.IndexOf("/", 14)
                    If (startindex = 14 + portal_guid.Length) Then
                        filename = "/Data/Objects/" & portal_guid.ToLower(CultureInfo.InvariantCulture) & filename.Substring(startindex)
                    End If
                End If

                ' Keys are lower-cased so the client's paths match database paths regardless of
                ' case.
                files2client(filename.ToLower(CultureInfo.InvariantCulture)) = fileversion
                BW2Global.Application.log("On Client: " & filename & " " & fileversion)
            Next

            Dim sg As StorageGroup = App("portals." & portal_guid).Create(False)
            Dim portal2 As Portal = App.Portal(portal_guid)

            Dim sSQL As String
            Dim oData As System.Data.IDataReader
            Try
                'ItemLocks check for download file 
                sSQL = "SELECT ItemLock_Date FROM tbw2ItemsLocks WHERE ItemLock_Item_ID=" & portal2.ID &
                       " AND ItemLock_SurviveSessionClose=1"
                oData = sg.GetDataReader(sSQL)
                If oData.Read() Then
                    Dim stopTime As DateTime = oData.GetDateTime(0)
                    Throw New BW2SecurityException("Portal is locked. Maintenance started " &
                                                   stopTime.ToShortDateString() &
                                                   " " & stopTime.ToShortTimeString())
                End If
                sg.CloseDataReader()

                msgOut.Write(1)
                msgOut.Write(ServerVersion)

                Dim dboid As Long = portal2.GuidToBOID(sg, "a7c63bd7-ce6a-40c9-825c-220ea34903b1") ' bwfcClientEntryFiles 
                oData =
                    sg.GetDataReader(
                        "SELECT Stream_Stream0, Stream_Stream2, CASE WHEN Stream_BusinessSolution_Guid='d09c0f31-f7ca-4d8a-8dbc-a4df3b137ea7' THEN 1 ELSE 0 END AS StreamOrder FROM tbw2Streams WHERE Stream_BOID=" &
                        dboid & " ORDER BY StreamOrder")

                Dim clientstrm As Hashtable
                Dim dbclientstrm As New Hashtable
                Dim bsstrm As Hashtable
                Dim filename As String
                Dim ftype As Integer
                Dim b() As Byte
                Dim lstrm() As Byte
                Dim filesfoldersonclientandserver As New Hashtable
                Dim sentfilestosolutionpath As New Hashtable
                Do While oData.Read
                    lstrm = CType(oData.GetValue(0), Byte())
                    clientstrm = Database.GetStreamProperties(lstrm)
                    filename = CStr(clientstrm("Server_Filename"))
                    If filename = "" Then Throw New Exception("Invalid filename")
                    filename = Replace(filename, "\", "/")
                    ftype = CInt(clientstrm("CurrentFileType"))
                    ' Rows without a data column are skipped, along with the filtered file types.
                    If oData.IsDBNull(1) OrElse ftype = 3 OrElse ftype = 1 OrElse (ftype = 5 AndAlso Not isService) OrElse
                       (ftype = 6 AndAlso isService) Then Continue Do
                    BW2Global.Application.log("On DB: " & filename & " " & CStr(clientstrm("CurrentSolutionVersion")))
                    ' portal guid in path shortening
                    If filename.StartsWith("/data/objects/", StringComparison.InvariantCultureIgnoreCase) AndAlso
                        filename.IndexOf("/", 14) > 0 Then
                        Dim startindex As Integer = filename.IndexOf("/", 14)
                        If (startindex = 14 + portal_guid.Length) Then
                            filename = "/Data/Objects/" & portal_guid.ToLower(CultureInfo.InvariantCulture) & filename.Substring(startindex)
                        End If
                    End If
                    ' do not send files twice
                    If Not sentfilestosolutionpath.ContainsKey(filename.ToLower(CultureInfo.InvariantCulture)) Then
                        ' The first stream seen for a path wins, and later ones are ignored. With
                        ' the ordering above, the named business solution's streams are used only
                        ' when no other stream supplies that path. A matching version sends
                        ' nothing but removes the path from the client list, so it is not reported
                        ' as client-only. Example: client "1.2" and database "1.2" give no entry;
                        ' database "1.3" sends the file.
                        If CStr(files2client(filename.ToLower(CultureInfo.InvariantCulture))) =
                             CStr(clientstrm("CurrentSolutionVersion")) Then
                            files2client.Remove(filename.ToLower(CultureInfo.InvariantCulture))
                            filesfoldersonclientandserver(filename.ToLower(CultureInfo.InvariantCulture)) = clientstrm("CurrentSolutionVersion")
                            sentfilestosolutionpath(filename.ToLower(CultureInfo.InvariantCulture)) = True
                        Else
                            lstrm = CType(oData.GetValue(1), Byte())
                            bsstrm = Database.GetStreamProperties(lstrm)
                            ' Without file content, the path stays in the client list and is not
                            ' marked as sent, so a later stream for the same path may still supply
                            ' it.
                            If bsstrm.ContainsKey("CurrentFileData") Then
                                files2client.Remove(filename.ToLower(CultureInfo.InvariantCulture))
                                filesfoldersonclientandserver(filename.ToLower(CultureInfo.InvariantCulture)) =
                                    clientstrm("CurrentSolutionVersion")
                                BW2Global.Application.log(
                                    "Downloading file: " & filename & " " & CStr(clientstrm("CurrentSolutionVersion")))
                                msgOut.Write(filename)
                                msgOut.Write(CType(clientstrm("CurrentSolutionVersion"), String))
                                b = CType(bsstrm("CurrentFileData"), Byte())
                                msgOut.Write(b.Length)
                                msgOut.Write(b)
                                sentfilestosolutionpath(filename.ToLower(CultureInfo.InvariantCulture)) = True
                            End If
                        End If
                    End If
                Loop
                sg.CloseDataReader()

                ' files only known on the client
                Dim cFilesList As IDictionaryEnumerator = files2client.GetEnumerator
                Dim clientcachedfile As DictionaryEntry
                ' Whatever remains in the client list was matched by neither a current nor a sent
                ' server file; each entry is reported with an empty version.
                While (cFilesList.MoveNext())
                    clientcachedfile = CType(cFilesList.Current, DictionaryEntry)
                    msgOut.Write(CStr(clientcachedfile.Key))
                    msgOut.Write("")
                End While

                ' A lone empty filename ends the list.
                msgOut.Write("")

            Catch ex As Exception
                BW2Global.Application.log(ex.Message)
                BW2Global.Application.log(ex.StackTrace)
                Throw
            Finally
                sg.Close()
            End Try
        End With
    End Sub

    ''' <summary>
    ''' StringDictionary treats keys case-insensitively. The login handler reads the "UserAgent"
    ''' entry the host sets here.
    ''' </summary>
    Private m_customValues As New StringDictionary

    ''' <summary>
    ''' Returns Nothing for a key that was never set.
    ''' </summary>
    Public Property Item(ByVal key As String) As String
        Get
            Return m_customValues.Item(key)
        End Get
        Set(ByVal Value As String)
            m_customValues.Item(key) = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads a whole file into memory with a single Read call. Any failure, such as a missing file
    ''' or denied access, yields an empty array instead of an exception.
    ''' </summary>
    Public Function GetFile(ByVal Filename As String) As Byte()
        Dim bContent() As Byte = New Byte() {}

        Try
            Dim fin As FileStream = New FileStream(Filename, FileMode.Open, FileAccess.Read)

            Try
                ReDim bContent(CInt(fin.Length) - 1)
                fin.Read(bContent, 0, bContent.Length)
            Finally
                fin.Close()
            End Try
        Catch
        End Try

        Return bContent
    End Function

    ''' <summary>
    ''' Runs a batch of remote procedure calls. An Int32 count is followed by that many serialized
    ''' calls, read straight from the underlying stream, and all are deserialized before any runs.
    ''' The reply repeats the count and then each call's serialized result in order, with all calls
    ''' sharing one RPCRequest. A count of 0 writes just 0. An exception from one call ends the
    ''' batch, and HandleRequest turns it into an error frame.
    ''' </summary>
    Private Sub HandleRemoteProcedureCallMessage(ByVal msgIn As BinaryReader, ByVal msgOut As BinaryWriter,
                                                 ByVal sess As Session)
        Dim req As New RPCRequest(sess, RequestID)

        Dim callCount As Integer = msgIn.ReadInt32()

        Dim stream As System.IO.Stream
        Dim methodCalls(callCount - 1) As ServerRPC.MethodCall
        Dim methodCall As ServerRPC.MethodCall
        Dim i As Integer

        stream = msgIn.BaseStream
        For i = 0 To callCount - 1
            methodCall = New ServerRPC.MethodCall()
            methodCalls(i) = methodCall
            methodCall.Deserialize(stream)
        Next

        msgOut.Write(callCount)
        For i = 0 To callCount - 1
            methodCalls(i).Invoke(req)
            methodCalls(i).Serialize(msgOut.BaseStream)
        Next
    End Sub

End Class
