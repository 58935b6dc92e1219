' Builds, sends and decodes one request-response exchange with the server for each concrete
' message type. Request or RequestAsync first calls GetRequestContent, which creates a connection,
' writes the id byte and the subclass body from OnRequest, chooses compression and encryption
' flags, and wraps the payload in an envelope. The connection stays in m_conn until HandleResponse
' clears it, so the send must happen between those two calls. HandleResponse strips the reply
' header and decrypts it, or turns an error reply into an exception, and the subclass then reads
' the result in OnResponse. Traffic counters go to the application's TrafficUpdater only when the
' application is interactive.
Imports System.Threading
Imports OblaTec.BW2Browser.Transport
Imports OblaTec.BW2Global
Imports OblaTec.BW2Global.Transport
Imports OblaTec.BW2Global.Security

Namespace Messages
Public MustInherit Class Message
    ''' <summary>
    ''' One CryptoProvider is shared by every message instance, both for encrypting requests and for
    ''' decrypting replies.
    ''' </summary>
    Private Shared sec As New CryptoProvider
    Private Shared ms_reqNo As Integer = 0

    Dim m_id As MessageID
    Dim m_portal As Portal
    Dim m_TrafficUpdater As TrafficUpdater

    Public TotalTime As Double = 0

    Protected Sub New(ByVal id As MessageID, ByVal portal As Portal)
        Me.m_id = id
        Me.m_portal = portal
        ' Only interactive applications get a TrafficUpdater; otherwise the field stays Nothing
        ' and both counter updates in this class are skipped.
        If m_portal.Application.Interactive Then
            m_TrafficUpdater = m_portal.Application.TrafficUpdater
        End If
    End Sub

    Protected ReadOnly Property Portal As Portal
        Get
            Return Me.m_portal
        End Get
    End Property

    Protected MustOverride Sub OnRequest(ByVal writer As System.IO.BinaryWriter)

    Public ReadOnly Property TrafficUpdater As TrafficUpdater
        Get
            Return Me.m_TrafficUpdater
        End Get
    End Property

    Protected Overridable Sub OnResponse(ByVal reader As System.IO.BinaryReader)
    End Sub

    ''' <summary>
    ''' Default request timeout in milliseconds, copied onto the connection before sending;
    ''' DBScriptMessage overrides it to add 5000 ms to its script timeout.
    ''' </summary>
    Protected Overridable Function Timeout() As Integer
        Return 60000
    End Function

    Public Sub Request()
        ' TotalTime is set in the Finally block, so it records the elapsed milliseconds even when
        ' sending or parsing throws.
        Dim CreationTime = DateTime.Now
        Try
            Dim encMethod As Byte = 0
            Dim secKey() As Byte
            Dim requestContent = GetRequestContent(encMethod, secKey)
            Dim responseContent = Me.SendRequest(requestContent)

            responseContent = HandleResponse(responseContent, encMethod, secKey)
            Dim ms As IO.MemoryStream = New IO.MemoryStream(responseContent, False)
            Dim reader As IO.BinaryReader = Nothing

            ' Replies to the compressed-response DBScript id carry a gzip body after decryption,
            ' so they are inflated before OnResponse reads them.
            If m_id = MessageID.DBScriptMessageCompressResponseID Then
                reader = New IO.BinaryReader(New IO.Compression.GZipStream(ms, IO.Compression.CompressionMode.Decompress))
            Else
                reader = New IO.BinaryReader(ms)
            End If

            Try
                OnResponse(reader)
            Finally
                reader.Close()
                ms.Close()
            End Try
        Finally
            Dim CompleteResponseTime = DateTime.Now
            TotalTime = CompleteResponseTime.Subtract(CreationTime).TotalMilliseconds
        End Try
    End Sub

    Private Function GetRequestContent(ByRef enctype As Byte, ByRef secKey() As Byte) As Byte()
        Dim ms As New IO.MemoryStream
        Dim writer As New IO.BinaryWriter(ms)
        Dim requestBytes() As Byte

        ' A fresh connection of the portal's configured type is created for each request and is
        ' given this message's timeout.
        Dim connection As Connection = CreateConnection()

        connection.Init(m_portal)
        connection.Timeout = Timeout()

        ' Determine whether we need to compress this content or not
        Dim compress = False
        ' Connections that implement IConnectionCompressable decide whether the payload is
        ' gzipped; all other connections never compress.
        If TypeOf (connection) Is IConnectionCompressable Then
            compress = DirectCast(connection, IConnectionCompressable).MustCompress
        End If

        If compress Then
            enctype = enctype Or MessageEncryptionMethod.GZip
        End If
        ' We do not encrypt during persistent login or anonymous login - we use kem instead
        If m_id = MessageID.LoginMessageID OrElse connection.MustEncrypt = False Then
            enctype = enctype Or MessageEncryptionMethod.Kem
        End If
        If connection.MustEncrypt Then
            enctype = enctype Or MessageEncryptionMethod.Kexe
        End If

        Try

            ' The plain payload is one byte of message id followed by whatever the subclass writes
            ' in OnRequest.
            writer.Write(CByte(m_id))
            OnRequest(writer)
            requestBytes = ms.ToArray
        Finally
            writer.Close()
            ms.Close()
        End Try

        ' request the current portal instance increment the pending traffic measurement if portal is an interactive interface
        If Me.m_TrafficUpdater IsNot Nothing Then
            ' The uncompressed size is counted before any compression or encryption, and the
            ' pending and message counts rise once per request.
            SyncLock (Me.m_TrafficUpdater)
                Me.m_TrafficUpdater.m_sentUncomp += requestBytes.Length
                Me.m_TrafficUpdater.m_messages += 1
                Me.m_TrafficUpdater.m_pending += 1
                Me.m_TrafficUpdater.RaiseUpdateEvent()
            End SyncLock
        End If

        Dim uncompressedLength As Int64 = requestBytes.Length

        ' With Kem the CryptoProvider's public key is used, otherwise the portal's own key; the
        ' key is handed back through secKey so HandleResponse can decrypt the reply with it.
        If enctype And MessageEncryptionMethod.Kem Then
            secKey = CryptoProvider.PublicKey
        Else
            secKey = m_portal.m_Key
        End If
        ' Kexe means AES encryption with an HMAC-SHA256 tag, with gzip added when the GZip flag is
        ' set; GZip alone compresses without encrypting; Kem alone leaves the bytes untouched.
        If enctype Then
            If enctype And MessageEncryptionMethod.Kexe Then
                If enctype And MessageEncryptionMethod.GZip Then
                    requestBytes = sec.Encrypt(requestBytes, secKey, EncryptionMethod.Aes, CompressionMethod.GZip, MessageAuthenticationMethod.HmacSha256)
                Else
                    requestBytes = sec.Encrypt(requestBytes, secKey, EncryptionMethod.Aes, CompressionMethod.None, MessageAuthenticationMethod.HmacSha256)
                End If
            ElseIf enctype And MessageEncryptionMethod.GZip Then
                requestBytes = sec.Encrypt(requestBytes, secKey, EncryptionMethod.None, CompressionMethod.GZip, MessageAuthenticationMethod.None)
            End If
        End If
        Dim compressedLength As Int64 = requestBytes.Length

        Dim m2 = New IO.MemoryStream
        Dim writer2 = New IO.BinaryWriter(m2)

        ' The envelope holds the flag byte, the 16-byte session GUID, a 4-byte length and the
        ' payload, so a 20-byte payload is sent as 41 bytes.
        writer2.Write(enctype)
        writer2.Write(New Guid(Portal.SessionGuid).ToByteArray)
        writer2.Write(requestBytes.Length)
        writer2.Write(requestBytes)

        Dim allRequestBytes = m2.ToArray()
        writer2.Close()
        m2.Close()

        ' The connection is stored for SendRequest or SendRequestAsync to use; HandleResponse
        ' resets it.
        m_conn = connection
        Return allRequestBytes
    End Function

    Private Function HandleResponse(ByVal responseContent() As Byte, ByVal enctype As Byte, ByVal secKey() As Byte) As Byte()
        m_conn = Nothing


        If responseContent Is Nothing OrElse responseContent.Length = 0 Then
            Throw New BW2Exception("No reply received from server")
        End If

        ' A first byte of 0 marks success: the status byte and the four bytes after it are
        ' dropped, so a 105-byte reply leaves a 100-byte payload, which is decrypted when the
        ' request used Kexe or GZip.
        If responseContent(0) = 0 Then
            ' good response
            Dim ld(responseContent.Length - 6) As Byte
            Array.Copy(responseContent, 5, ld, 0, responseContent.Length - 5)
            responseContent = ld
            Dim length As Int64 = responseContent.Length
            If (enctype And (MessageEncryptionMethod.Kexe Or MessageEncryptionMethod.GZip)) Then
                responseContent = sec.Decrypt(responseContent, secKey)
            End If
        Else
            ' An error reply holds the status byte, a message string and a second string that is
            ' skipped, optionally followed by a details string and an Int32 SQL error code; if
            ' those are absent or unreadable, details stay empty and the code stays -1.
            Dim ms As New IO.MemoryStream(responseContent, False)
            Dim reader As New IO.BinaryReader(ms)
            reader.ReadByte()
            Dim errmsg As String = reader.ReadString
            reader.ReadString()

            Dim details As String = ""
            Dim sqlErrorCode As Integer = -1
            Try
                If reader.PeekChar <> -1 Then
                    details = reader.ReadString()
                    sqlErrorCode = reader.ReadInt32()
                End If
            Catch
            End Try
            reader.Close()
            ms.Close()
            Dim bwse As PelriVexException
            ' Only the exact text "Session expired" yields a SessionException, so callers can tell
            ' an expired session apart from other server errors.
            If errmsg = "Session expired" Then
                bwse = New SessionException(errmsg, details)
            Else
                bwse = New PelriVexException(errmsg, details)
            End If
            bwse.SqlErrorCode = sqlErrorCode
            Throw bwse
        End If

        ' Received bytes are counted after decryption, which matches how the sent count is taken
        ' before encryption.
        If m_TrafficUpdater IsNot Nothing Then
            SyncLock (Me.m_TrafficUpdater)
                Me.m_TrafficUpdater.m_rcvdUncomp += responseContent.Length
            End SyncLock
        End If

        Return responseContent
    End Function

    Private Function SendRequest(ByVal bs() As Byte) As Byte()
        Return m_conn.SendRequest(bs)
    End Function

    ''' <summary>
    ''' Writes the same id-plus-body layout that GetRequestContent produces before any compression,
    ''' encryption or envelope is applied.
    ''' </summary>
    Friend Sub CallOnRequest(ByVal writer As IO.BinaryWriter)
        writer.Write(CByte(m_id))
        OnRequest(writer)
    End Sub

    Public Overrides Function tostring() As String
        Return Me.gettype.name + " id=" + CStr(m_id)
    End Function

#Region "Threading"
    Private WithEvents m_conn As Connection

    ''' <summary>
    ''' Activator.CreateInstance needs the connection type to have a public parameterless
    ''' constructor; subclasses may override this to supply a different connection.
    ''' </summary>
    Protected Overridable Function CreateConnection() As Connection
        Return DirectCast(Activator.CreateInstance(m_portal.m_ConnectionType), Connection)
    End Function

    ''' <summary>
    ''' Runs the same steps as Request, except that the send is awaited and the cancellation token
    ''' is passed on to the connection.
    ''' </summary>
    Public Overloads Async Function RequestAsync(cancelToken As CancellationToken) As Task
        Dim CreationTime = DateTime.Now

        Try
            Dim encMethod As Byte = 0
            Dim secKey() As Byte
            Dim requestContent = GetRequestContent(encMethod, secKey)
            Dim responseContent = Await Me.SendRequestAsync(requestContent, cancelToken)

            responseContent = HandleResponse(responseContent, encMethod, secKey)
            Dim ms As IO.MemoryStream = New IO.MemoryStream(responseContent, False)
            Dim reader As IO.BinaryReader = Nothing

            If m_id = MessageID.DBScriptMessageCompressResponseID Then
                reader = New IO.BinaryReader(New IO.Compression.GZipStream(ms, IO.Compression.CompressionMode.Decompress))
            Else
                reader = New IO.BinaryReader(ms)
            End If

            Try
                OnResponse(reader)
            Finally
                reader.Close()
                ms.Close()
            End Try
        Finally
            Dim CompleteResponseTime = DateTime.Now
            TotalTime = CompleteResponseTime.Subtract(CreationTime).TotalMilliseconds
        End Try
    End Function

    Private Async Function SendRequestAsync(bs() As Byte, cancelToken As CancellationToken) As Task(Of Byte())
        Return Await m_conn.SendRequestAsync(bs, cancelToken)

    End Function
#End Region
End Class
End Namespace
