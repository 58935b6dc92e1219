' Sends each request body as an HTTP POST to the current tunnel URL plus "io.bw2" and returns the
' reply bytes, un-gzipping the reply when it starts with the gzip signature. Init picks the URL
' list for the portal from the application's shared table. Every send calls RotateURLs first, so a
' list with several URLs is cycled across requests. Timeouts loop back for another attempt after a
' pause, while other transport failures go through ProcessRequestFailed, which always throws. One
' HttpClient is shared by every instance and created on first use, so its handler takes the
' credentials of whichever instance sends first.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security

Imports System.IO

Imports BW2Client
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Text
Imports OblaTec.BW2Browser.Inbox
Imports OblaTec.BW2Browser.Transport
Imports OblaTec.BW2Browser.Messages
Imports System.Diagnostics
Imports OblaTec.BW2Browser.Communication

Namespace Global.OblaTec.BW2Browser.Communication
Public Class HttpClientConnection
    Implements OblaTec.BW2Browser.Transport.Connection, OblaTec.BW2Browser.Transport.IConnectionCompressable

    Const CompletionURL As String = "io.bw2"

    Protected Shared m_httpClient As Net.Http.HttpClient
    ''' <summary>
    ''' Accepts a server certificate only when the platform reports no policy errors at all.
    ''' </summary>
    Private Shared Function CertificateValidation(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        Return sslPolicyErrors = SslPolicyErrors.None
    End Function
    ''' <summary>
    ''' Builds the client once for the whole process. Its own timeout is infinite because each
    ''' request is limited instead by a CancellationTokenSource of Timeout milliseconds in
    ''' SendRequestAsync.
    ''' </summary>
    Protected Overridable Sub InitHttpRequest()
        If m_httpClient Is Nothing Then
            m_httpClient = New Net.Http.HttpClient(CreateHttpClientHandler)
            m_httpClient.DefaultRequestHeaders.UserAgent.ParseAdd(m_Application.UserAgent)
            m_httpClient.Timeout = Threading.Timeout.InfiniteTimeSpan

            ' Idle time and lease are both 300000 ms. With a lease set, pooled connections to this
            ' endpoint are closed and reopened after five minutes, even while busy.
            Dim ServicePoint = Net.ServicePointManager.FindServicePoint(New Uri(m_connection_url & CompletionURL))
            ServicePoint.MaxIdleTime = TimeSpan.FromMinutes(5).TotalMilliseconds
            ServicePoint.ConnectionLeaseTimeout = TimeSpan.FromMinutes(5).TotalMilliseconds
        End If
    End Sub
    Protected Overridable Function CreateHttpClientHandler() As Net.Http.HttpClientHandler
        Dim result = New Net.Http.HttpClientHandler

        ' PreAuthenticate sends the credentials with later requests without first waiting for a
        ' challenge.
        result.Credentials = m_Application.Credentials.GetCredentials()
        result.PreAuthenticate = True

        Return result
    End Function
    ' initialize certificate validation callback.
    Shared Sub New()
        ' The callback and connection limit are process-wide ServicePointManager settings, so they
        ' affect other HTTP code in the same process too.
        Net.ServicePointManager.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(AddressOf CertificateValidation)

        Net.ServicePointManager.DefaultConnectionLimit = 100
    End Sub

    Private m_connection_url As String
    Private m_trafficupdater As OblaTec.BW2Browser.Messages.TrafficUpdater
    Private m_Application As Application
    Private m_bytesSent As Long = 0
    Private m_bytesReceived As Long = 0
    ''' <summary>
    ''' Ordered failover list. Element 0 is always the URL in use, and RotateURLs reorders it in
    ''' place.
    ''' </summary>
    Private m_URLs() As String = New String() {}
    ''' <summary>
    ''' Stays False until the first RotateURLs call on a list of more than one URL. Only that first
    ''' call may go back to the original list.
    ''' </summary>
    Private m_failovered As Boolean = False

    ' New encryption options
    Private m_UseHTMLWrapper As Boolean = False

    ''' <summary>
    ''' Copied into m_UseHTMLWrapper by each constructor, so changing it later does not affect
    ''' connections that already exist.
    ''' </summary>
    Private Shared ms_UseHTMLWrapper As Boolean = False

    Private Const EncodeHTML_Begin As String = "<html><body><p>"
    Private Const EncodeHTML_End As String = "</p></body></html>"

    Shared Property DefaultUseHTMLWrapper As Boolean
        Get
            Return ms_UseHTMLWrapper
        End Get
        Set(value As Boolean)
            ms_UseHTMLWrapper = value
        End Set
    End Property

    Public Sub New()
        ' Milliseconds. This is the per-request limit used in SendRequestAsync.
        Me.Timeout = 30000 'Repeat default from interface to make sure it compiles
        m_UseHTMLWrapper = Me.DefaultUseHTMLWrapper
    End Sub
    Public ReadOnly Property UseHTMLWrapper As Boolean
        Get
            Return Me.m_UseHTMLWrapper
        End Get
    End Property
    ReadOnly Property MustEncrypt() As Boolean Implements OblaTec.BW2Browser.Transport.Connection.MustEncrypt
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property MustCompress() As Boolean Implements OblaTec.BW2Browser.Transport.IConnectionCompressable.MustCompress
        Get
            Return False
        End Get
    End Property

    Private Shared ms_connection_url As String = ""
    ''' <summary>
    ''' Incremented in Init and decremented in Close, counting open connections across all
    ''' instances.
    ''' </summary>
    Private Shared ms_CurrentConnections As Integer = 0
    Private Shared ReadOnly tsConnectionStatistics As New TraceSource("Portal.Connection.Statistics")

    Shared m_LastMeasurementTicks As Long

    Shared ReadOnly MinMeasurementIntervalTicks As Long = TimeSpan.FromSeconds(1).Ticks

    ''' <summary>
    ''' Starts from the portal's TunnelURL. A non-empty URL list stored for this portal's GUID
    ''' overrides it with its first entry. Errors reading the table leave the tunnel URL in place.
    ''' </summary>
    Public Sub Init(ByVal portal As Portal) Implements OblaTec.BW2Browser.Transport.Connection.Init
        m_connection_url = portal.TunnelURL
        m_trafficupdater = portal.Application.TrafficUpdater
        m_Application = portal.Application

        Try
            Dim urlsSetting = "Settings." & portal.GUID & ".URLs"
            If m_Application.SharedHashTable.ContainsKey(urlsSetting) Then
                Dim URLs() As String = m_Application.SharedHashTable(urlsSetting)
                m_URLs = URLs
                If m_URLs.Length > 0 Then
                    m_connection_url = m_URLs(0)
                End If
            End If
        Catch ex As Exception
            'ignore what we cant do anything about.
        End Try

        Threading.Interlocked.Increment(ms_CurrentConnections)

    End Sub

    Private Function ResetURLs() As Boolean
        ' Returns True only when a stored original list exists, is non-empty and starts with a URL
        ' other than the current one. It then switches to a copy, so later in-place rotation
        ' leaves the stored original untouched.
        Dim originalURLsSetting = "Settings." & m_Application.Portal.GUID & ".URLs.Original"
        If m_Application.SharedHashTable.ContainsKey(originalURLsSetting) Then
            Dim URLs() As String = m_Application.SharedHashTable(originalURLsSetting)
            If URLs.Length > 0 AndAlso URLs(0) <> m_connection_url Then
                m_URLs = URLs.Clone
                m_connection_url = m_URLs(0)
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Rotates or resets the URLs when a new request starts.
    ''' </summary>
    Public Sub RotateURLs()
        ' Example: with {A,B,C} and no earlier failover, an original list starting with X replaces
        ' the list and X is used. Otherwise the list becomes {B,C,A} and B is used. After that,
        ' every call rotates by one. Lists of zero or one URL are never changed.
        If m_URLs.Length > 1 Then
            If m_failovered = False Then
                If ResetURLs() Then
                    m_failovered = True
                    Return
                End If
            End If
            Dim firstElement = m_URLs(0)
            Array.Copy(m_URLs, 1, m_URLs, 0, m_URLs.Length - 1)
            m_URLs(m_URLs.GetUpperBound(0)) = firstElement
            m_connection_url = m_URLs(0)
            m_failovered = True
        End If
    End Sub

    Private Function IsFailoverError(ByVal status As System.Nullable(Of Net.HttpStatusCode)) As Boolean
        If status Is Nothing Then Return True
        Select Case status.Value
            Case Net.HttpStatusCode.NotFound, Net.HttpStatusCode.InternalServerError, System.Net.HttpStatusCode.Gone, Net.HttpStatusCode.GatewayTimeout, Net.HttpStatusCode.Forbidden, Net.HttpStatusCode.BadRequest, Net.HttpStatusCode.ServiceUnavailable
                Return True
            Case Else
                Return False
        End Select
    End Function

    Public Sub Dispose() Implements OblaTec.BW2Browser.Transport.Connection.Dispose
        Close()
    End Sub

    ''' <summary>
    ''' Handler exceptions from Closed are swallowed so cleanup still runs. The dropped application
    ''' and traffic references mean the instance cannot send after this.
    ''' </summary>
    Public Sub Close() Implements OblaTec.BW2Browser.Transport.Connection.Close
        Try
            RaiseEvent Closed()
        Catch

        End Try
        m_trafficupdater = Nothing
        m_Application = Nothing

        Threading.Interlocked.Decrement(ms_CurrentConnections)
    End Sub

    Public Property Timeout As Integer Implements OblaTec.BW2Browser.Transport.Connection.Timeout

    Public Event ReceiveProgress(ByVal receivedBytes As Integer, ByVal totalBytes As Integer) Implements OblaTec.BW2Browser.Transport.Connection.ReceiveProgress

    Public Event SendProgress(ByVal sentBytes As Integer, ByVal totalBytes As Integer) Implements OblaTec.BW2Browser.Transport.Connection.SendProgress

    Public Event Closed() Implements OblaTec.BW2Browser.Transport.Connection.Closed

    ''' <summary>
    ''' Shared across all instances and never reset here. Only the first failure in the process
    ''' skips rotation.
    ''' </summary>
    Shared GetResponseFailedCounter As Integer = 0

    ''' <summary>
    ''' Logs the failing URL and its first resolved address, ignoring DNS errors. From the second
    ''' failure on, it rotates the list and writes it back under the shared table's lock so other
    ''' users see the new order. It always ends by throwing BW2IOException wrapping e.
    ''' </summary>
    Private Sub ProcessRequestFailed(ByVal e As System.Exception, ByVal requestUri As System.Uri)

        Try
            Dim ip = System.Net.Dns.GetHostEntry(requestUri.Host).AddressList(0).ToString
            Portal.CurrentInstance.Trace.Log("The request failed for the following url: " & requestUri.AbsoluteUri & ", resolved to " & ip, Nothing)
        Catch
        End Try


        If (GetResponseFailedCounter > 0) Then
            RotateURLs()

            SyncLock m_Application.SharedHashTable
                Dim urlsSetting = "Settings." & m_Application.Portal.GUID & ".URLs"
                m_Application.SharedHashTable(urlsSetting) = m_URLs
            End SyncLock
        End If

        Threading.Interlocked.Increment(GetResponseFailedCounter)


        Throw New BW2IOException("Retry 98765", e)
    End Sub


    ''' <summary>
    ''' With a single URL, it only pauses one second. With several, it rotates and logs only when
    ''' tries is at least 2. IIf evaluates both arms, and prints the status or "Timeout" when there
    ''' is none.
    ''' </summary>
    Private Sub ProcessFailover(ByVal tries As Integer, ByVal responseStatusCode As Net.HttpStatusCode?)
        If (m_URLs.Length > 1) Then
            If tries >= 2 Then
                Dim OriginalURL = m_connection_url
                RotateURLs()

                m_Application.Portal.Trace.Log("Trying to failover to: " & m_connection_url & " (from " & OriginalURL & " Reason.Status=" & IIf(responseStatusCode.HasValue, responseStatusCode, "Timeout").ToString & ")", Nothing)
                GC.Collect()
                Threading.Thread.Sleep(1000)
            End If
        Else
            GC.Collect()
            Threading.Thread.Sleep(1000)
        End If
    End Sub

    Public Function SendRequest(ByVal b() As Byte) As Byte() Implements OblaTec.BW2Browser.Transport.Connection.SendRequest
        ' Blocks the calling thread until the async send completes. Nothing becomes an empty
        ' CancellationToken, so only Timeout can cancel.
        Return SendRequestAsync(b, Nothing).GetAwaiter.GetResult
    End Function

    Async Function SendRequestAsync(ByVal b() As Byte, ByVal cancelToken As System.Threading.CancellationToken) As Task(Of Byte()) Implements OblaTec.BW2Browser.Transport.Connection.SendRequestAsync
        Dim request_retry As Integer = 0

retry_connection:
        ' Runs on every attempt, including jumps back to retry_connection, so each attempt can hit
        ' a different URL.
        RotateURLs()
        Dim requestUri = New System.Uri(m_connection_url & CompletionURL)

        InitHttpRequest()

        Using request = New HttpRequestMessage(Net.Http.HttpMethod.Post, requestUri)
            Dim httpResponseMessage As HttpResponseMessage
            request.Content = New StreamContent(
                New HttpRequestMessageStream(b,
                                    Sub(offset, length, count)
                                        m_bytesSent += count
                                        m_trafficupdater.BytesSending(count)
                                        Try
                                            RaiseEvent SendProgress(offset, length)
                                        Catch be As OblaTec.BW2Browser.BusinessObjects.BW2CancelledException
                                            Throw
                                        Catch ex As Exception
                                        End Try
                                    End Sub))

            ' The length is set explicitly from the array, so the header does not depend on the
            ' wrapping stream reporting a length.
            request.Content.Headers.ContentLength = b.Length
            request.Content.Headers.ContentType = MediaTypeHeaderValue.Parse("application/json")

            Try
                ' The linked token fires on either the Timeout milliseconds or the caller's token.
                ' Because headers-only completion is used and both sources are disposed before the
                ' body is read, this limit covers only the wait for response headers.
                Using cancelSource As New Threading.CancellationTokenSource(Timeout)
                    Using linkedToken = Threading.CancellationTokenSource.CreateLinkedTokenSource(cancelSource.Token, cancelToken)
                        httpResponseMessage = Await m_httpClient.SendAsync(request, Net.Http.HttpCompletionOption.ResponseHeadersRead, linkedToken.Token).ConfigureAwait(False)
                    End Using
                End Using
            Catch tce As TaskCanceledException
                ' A timeout and a caller cancellation both arrive here. Either way the code pauses
                ' in ProcessFailover and starts over at retry_connection.
                ProcessFailover(request_retry + 1, Nothing)
                GoTo retry_connection
            Catch e As HttpRequestException
                If e.InnerException IsNot Nothing AndAlso TypeOf e.InnerException Is System.Net.WebException AndAlso
                    CType(e.InnerException, System.Net.WebException).Status = System.Net.WebExceptionStatus.RequestCanceled Then
                    Throw 'The request was canceled
                Else
                    ' ProcessRequestFailed always throws, so execution reaches the response
                    ' handling only when httpResponseMessage was assigned.
                    ProcessRequestFailed(e, requestUri)
                End If
            Catch ex As Exception
                Throw
            End Try

            With httpResponseMessage
                Try
                    ' Reads the body. Read errors other than the disk-full socket code are routed
                    ' through ProcessRequestFailed, which rethrows as BW2IOException.
                    Return Await GetResponseAsync(httpResponseMessage)
                Catch e As System.Net.Http.HttpRequestException
                    Const ERROR_DISK_FULL As Integer = 112 ' define error code
                    If e.InnerException IsNot Nothing AndAlso TypeOf e.InnerException Is System.Net.Sockets.SocketException AndAlso
                        CType(e.InnerException, System.Net.Sockets.SocketException).ErrorCode = ERROR_DISK_FULL Then
                        Throw
                        'Disk full, retrying does not work..
                    Else
                        ProcessRequestFailed(e, requestUri)
                    End If
                Catch ex As OblaTec.BW2Browser.BusinessObjects.BW2CancelledException
                    Throw
                Catch ex As Exception
                    Throw
                End Try
            End With
        End Using
    End Function

    Private Async Function GetResponseAsync(ByVal m_httpResponseMessage As HttpResponseMessage) As Task(Of Byte())
        Using responseStream = Await m_httpResponseMessage.Content.ReadAsStreamAsync

            ' Two-byte buffer for sniffing the gzip signature 1F 8B. If the stream yields fewer
            ' bytes, the unread slot stays zero, the test fails, and only firstBytes bytes are
            ' kept.
            Dim b1(1) As Byte
            Dim firstBytes As Integer = responseStream.Read(b1, 0, 2)
            If b1(0) = &H1F AndAlso b1(1) = &H8B Then
                'GZip response
                Using result As New MemoryStream, zipStream As New System.IO.Compression.GZipStream(responseStream, Compression.CompressionMode.Decompress)

                    ' VB array bounds are upper bounds, so the buffer holds BufferSize + 1 bytes.
                    Dim buffer(Communication.Connection.BufferSize) As Byte
                    Dim len As Integer
                    Dim recvbytes As Integer = 0

                    len = zipStream.Read(buffer, 0, buffer.Length)
                    While len > 0
                        result.Write(buffer, 0, len)
                        recvbytes += len
                        m_trafficupdater.BytesReceiving(len)
                        Try
                            ' totalBytes is passed as Nothing, which is 0 for Integer, since the
                            ' full length is not known here. A handler can stop the download by
                            ' throwing BW2CancelledException.
                            RaiseEvent ReceiveProgress(recvbytes, Nothing)
                        Catch be As OblaTec.BW2Browser.BusinessObjects.BW2CancelledException
                            Throw
                        Catch ex As Exception
                        End Try

                        len = zipStream.Read(buffer, 0, buffer.Length)
                    End While

                    Return result.ToArray
                End Using
            Else
                'Uncompressed response

                Using result As New MemoryStream

                    Dim buffer(Communication.Connection.BufferSize) As Byte
                    Dim len As Integer
                    Dim recvbytes As Integer = 0

                    ' The two bytes read for the gzip check are the start of the reply.
                    result.Write(b1, 0, firstBytes)
                    len = responseStream.Read(buffer, 0, buffer.Length)
                    While len > 0
                        result.Write(buffer, 0, len)
                        ' recvbytes counts only the bytes read in this loop, not the two sniffed
                        ' bytes written just before it.
                        recvbytes += len
                        m_trafficupdater.BytesReceiving(len)
                        Try
                            RaiseEvent ReceiveProgress(recvbytes, Nothing)
                        Catch be As OblaTec.BW2Browser.BusinessObjects.BW2CancelledException
                            Throw
                        Catch ex As Exception
                        End Try

                        len = responseStream.Read(buffer, 0, buffer.Length)
                    End While

                    Return result.ToArray
                End Using
            End If
        End Using
    End Function

End Class

End Namespace
