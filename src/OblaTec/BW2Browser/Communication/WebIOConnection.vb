' Provides an HTTP POST transport for one portal, with failover across a list of tunnel addresses.
' Init picks the starting URL, preferring a per-portal list from the application's shared hash
' table over the portal's TunnelURL. InitWebRequest builds each request against that URL plus a
' fixed suffix, using the application's credentials, user agent and timeouts. RotateURLs switches
' the active address, and the two classifier functions decide which network or HTTP failures
' justify a switch. A shared counter tracks open connections: Init increments it and Close
' decrements it.
Imports System.Net
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Proxies
Imports OblaTec.BW2Browser.Transport
Imports OblaTec.BW2Browser.Messages
Imports System.Web
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports System.Threading.Tasks
Imports System.IO.Compression
Imports System.IO

Namespace Global.OblaTec.BW2Browser.Communication
Partial Public Class WebIOConnection
    Implements Transport.Connection, IConnectionCompressable

    Protected m_webreq As HttpWebRequest
    Private m_webresp As HttpWebResponse
    Private m_connection_url As String
    Private m_trafficupdater As TrafficUpdater
    Private m_Application As Application

    Private m_bytesSent As Long = 0
    Private m_bytesReceived As Long = 0

    ''' <summary>
    ''' Accepts a server certificate only when the platform reported no policy errors, so any chain,
    ''' name or availability error rejects it. It is installed through ServicePointManager, so it
    ''' applies to every HttpWebRequest in the process.
    ''' </summary>
    Private Shared Function CertificateValidation(sender As Object, certificate As X509Certificate, chain As X509Chain, sslPolicyErrors As SslPolicyErrors) As Boolean
        Return sslPolicyErrors = SslPolicyErrors.None
    End Function

    Protected Overridable Sub InitWebRequest()
        ' The target is the current connection URL with the completion suffix appended by plain
        ' concatenation, so the stored URL must already end with the separator the server expects.
        ' A fresh request object is built on every call because HttpWebRequest instances are
        ' single-use.
        m_webreq = DirectCast(System.Net.HttpWebRequest.Create(m_connection_url & CompletionURL), System.Net.HttpWebRequest)
        m_webreq.Method = "POST"
        m_webreq.Credentials = m_Application.Credentials.GetCredentials()
        m_webreq.PreAuthenticate = True
        ' When UseHTMLWrapper is set, the content type is form-encoded, matching a payload wrapped
        ' in the HTML markers; otherwise the payload is sent as raw octet-stream.
        If UseHTMLWrapper Then
            m_webreq.ContentType = "application/x-www-form-urlencoded"
        Else
            m_webreq.ContentType = "application/octet-stream"
        End If
        m_webreq.UserAgent = m_Application.UserAgent
        ' With chunking and pipelining off, the body needs a known Content-Length. Timeout bounds
        ' the whole request, while the application's ConnectionTimeout bounds each individual
        ' stream read or write.
        m_webreq.SendChunked = False
        m_webreq.Timeout = Timeout
        m_webreq.ReadWriteTimeout = m_Application.ConnectionTimeout
        m_webreq.Pipelined = False
    End Sub

    Shared Sub New()
        ' Runs once before the class is first used. It replaces any certificate callback set
        ' elsewhere and raises the per-host connection cap to 100.
        ServicePointManager.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(AddressOf CertificateValidation)
        ServicePointManager.DefaultConnectionLimit = 100
    End Sub

    Private Shared ms_UseHTMLWrapper As Boolean = False
    Private Shared ms_connection_url As String = ""
    ''' <summary>
    ''' Live connection count across all instances, changed only through Interlocked.
    ''' </summary>
    Private Shared ms_CurrentConnections As Integer = 0

    Private Shared ReadOnly tsConnectionStatistics As TraceSource = New TraceSource("Portal.Connection.Statistics")
    Private Shared m_LastMeasurementTicks As Long
    Private Shared ReadOnly MinMeasurementIntervalTicks As Long = TimeSpan.FromSeconds(1).Ticks

    Public Shared Property DefaultUseHTMLWrapper() As Boolean
        Get
            Return ms_UseHTMLWrapper
        End Get
        Set(value As Boolean)
            ms_UseHTMLWrapper = value
        End Set
    End Property

    Public Sub New()
        ' Each instance copies the shared default when it is constructed, so later changes to
        ' DefaultUseHTMLWrapper affect only connections created afterwards.
        m_UseHTMLWrapper = DefaultUseHTMLWrapper
    End Sub

    Private m_UseHTMLWrapper As Boolean = False
    Public ReadOnly Property UseHTMLWrapper() As Boolean
        Get
            Return m_UseHTMLWrapper
        End Get
    End Property

    Const CompletionURL As String = "io.cyrivo"
    Private Const EncodeHTML_Begin As String = "<html><body><p>"
    Private Const EncodeHTML_End As String = "</p></body></html>"

    Public ReadOnly Property MustEncrypt As Boolean Implements Transport.Connection.MustEncrypt
        Get
            Return False
        End Get
    End Property
    Public ReadOnly Property MustCompress As Boolean Implements IConnectionCompressable.MustCompress
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Ordered list of candidate tunnel URLs; whenever the list is non-empty, element 0 is the
    ''' active URL. It starts empty, which makes RotateURLs do nothing.
    ''' </summary>
    Private m_URLs() As String = New String() {}
    ''' <summary>
    ''' Set by the first RotateURLs call whether it resets or rotates, so the original list is
    ''' restored at most once before plain rotation takes over.
    ''' </summary>
    Private m_failovered As Boolean = False

    Public Sub Init(ByVal portal As Portal) Implements Transport.Connection.Init
        m_connection_url = portal.TunnelURL
        m_trafficupdater = portal.Application.TrafficUpdater
        m_Application = portal.Application
        Try
            ' The URL list is looked up under a key built from the portal GUID. If the key is
            ' missing, or its value is not a String array, TunnelURL stays in use; a failed cast
            ' is swallowed by the empty Catch.
            Dim name As String = "Settings." & portal.GUID & ".URLs"
            If m_Application.SharedHashTable.ContainsKey(name) Then
                Dim addresses() As String = DirectCast(m_Application.SharedHashTable(name), String())
                m_URLs = addresses
                If m_URLs.Length > 0 Then _
                    m_connection_url = m_URLs(0)
            End If
        Catch ex As Exception

        End Try

        ' Counted even when the lookup fails.
        Threading.Interlocked.Increment(ms_CurrentConnections)
    End Sub
    Private Function ResetURLs() As Boolean
        ' Restores from the separate ".URLs.Original" entry. It returns True only when that list
        ' is non-empty and its first address differs from the current one. The array is cloned, so
        ' later rotation leaves the stored original untouched.
        Dim name As String = "Settings." & m_Application.Portal.GUID & ".URLs.Original"
        If m_Application.SharedHashTable.ContainsKey(name) Then
            Dim addresses() As String = DirectCast(m_Application.SharedHashTable(name), String())
            If addresses.Length > 0 AndAlso addresses(0) <> m_connection_url Then
                m_URLs = CType(addresses.Clone(), String())
                m_connection_url = m_URLs(0)
                Return True
            End If
        End If
        Return False
    End Function

    Public Sub RotateURLs()
        ' Zero or one address leaves nothing to rotate.
        If m_URLs.Length <= 1 Then Return
        If Not m_failovered Then
            If ResetURLs() Then
                m_failovered = True
                Return
            End If
        End If

        ' Rotates left by one. For {A,B,C}, Array.Copy produces {B,C,C}, then A fills the last
        ' slot to give {B,C,A}, and B becomes the active URL.
        Dim first_url As String = m_URLs(0)
        Array.Copy(m_URLs, 1, m_URLs, 0, m_URLs.Length - 1)
        m_URLs(m_URLs.GetUpperBound(0)) = first_url

        m_connection_url = m_URLs(0)
        m_failovered = True
    End Sub

    Private Function IsFailoverError(ByVal status As WebExceptionStatus) As Boolean
        Select Case status
            ' Network-level failures count as reasons to try another address, including
            ' ProtocolError (a non-success HTTP response) and Timeout. Any status not listed, such
            ' as TrustFailure, returns False.
            Case WebExceptionStatus.ConnectionClosed, WebExceptionStatus.NameResolutionFailure, WebExceptionStatus.ProxyNameResolutionFailure, WebExceptionStatus.ConnectFailure, WebExceptionStatus.SendFailure, WebExceptionStatus.RequestCanceled, WebExceptionStatus.ProtocolError
                Return True
            Case WebExceptionStatus.Timeout
                Return True
        End Select
        Return False
    End Function

    Private Function IsFailoverRetryError(ByVal status As HttpStatusCode) As Boolean
        Select Case status
            ' HTTP statuses that justify retrying on another address; codes not listed, such as
            ' Unauthorized, return False.
            Case HttpStatusCode.ServiceUnavailable, HttpStatusCode.BadRequest, HttpStatusCode.Forbidden, HttpStatusCode.GatewayTimeout, HttpStatusCode.Gone, HttpStatusCode.InternalServerError, HttpStatusCode.NotFound
                Return True
            Case Else
                Return False
        End Select
    End Function


    Public Sub Dispose() Implements IDisposable.Dispose
        Close()
    End Sub

    Public Sub Close() Implements Transport.Connection.Close
        Try

            ' Exceptions thrown by subscribers are swallowed so the cleanup below still runs.
            RaiseEvent Closed()
        Catch
        End Try

        If m_webresp IsNot Nothing Then
            m_webresp.Close()
            m_webresp = Nothing
        End If
        m_webreq = Nothing
        m_trafficupdater = Nothing
        m_Application = Nothing
        Threading.Interlocked.Decrement(ms_CurrentConnections)
    End Sub

    ''' <summary>
    ''' In milliseconds, defaulting to 30 seconds; InitWebRequest copies it onto each request.
    ''' </summary>
    Public Property Timeout() As Integer = 30000 Implements Transport.Connection.Timeout

    Public Event ReceiveProgress(ByVal received As Integer, ByVal total As Integer) Implements BW2Browser.Transport.Connection.ReceiveProgress
    Public Event SendProgress(ByVal sent As Integer, ByVal total As Integer) Implements BW2Browser.Transport.Connection.SendProgress
    Public Event Closed() Implements BW2Browser.Transport.Connection.Closed

    Public Overloads Async Function SendRequestAsync(ByVal b() As Byte, cancelToken As CancellationToken) As Task(Of Byte()) Implements Transport.Connection.SendRequestAsync
        ' Runs the synchronous SendRequest on a thread-pool thread and returns its bytes to the
        ' awaiting caller.
        Return Await Task.Run(Function() Me.SendRequest(b))
    End Function

End Class
End Namespace
