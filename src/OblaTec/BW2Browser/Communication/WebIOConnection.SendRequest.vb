Imports System.Web
Imports OblaTec.BW2Global
Imports System.Net
Imports System.IO
Imports System.IO.Compression

Namespace Global.OblaTec.BW2Browser.Communication
Partial Public Class WebIOConnection

    ''' <summary>
    ''' Shared by all instances and raised atomically each time a WebException ends in a
    ''' BW2IOException; nothing in this file reads it.
    ''' </summary>
    Shared GetResponseFailedCounter As Integer = 0

    ''' <summary>
    ''' Posts the request to the portal server and returns its reply. Addresses that fail with a
    ''' failover error are left for the next one of the list; any other failure is thrown as a
    ''' BW2IOException, which the caller answers by sending again.
    ''' </summary>
    Public Function SendRequest(ByVal b() As Byte) As Byte() Implements Transport.Connection.SendRequest
        ' The tries count spans address rotations; with three addresses, failures on tries 1 to 3
        ' fail over and a failure on try 4 throws.
        Dim tries As Integer = 0
        Do
            tries += 1
            ' Runs on every pass, including after a failover Continue Do, so that each attempt
            ' sends a fresh request.
            InitWebRequest()
            Dim body() As Byte = b
            ' The wrapped body is the payload as Base64, then URL-encoded, between the two
            ' markers, as ASCII bytes; ReadResponse undoes these steps in reverse order.
            If UseHTMLWrapper Then
                body = System.Text.Encoding.ASCII.GetBytes(EncodeHTML_Begin & HttpUtility.UrlEncode(Convert.ToBase64String(b)) & EncodeHTML_End)
            End If
            ' Set to the final body length, after wrapping, before the request stream is opened.
            m_webreq.ContentLength = body.Length
            Dim started As Long = Stopwatch.GetTimestamp()
            Try
                Using requestStream As Stream = m_webreq.GetRequestStream()
                    Dim offset As Integer = 0
                    While offset < body.Length
                        ' The body is written in chunks of BufferSize so that progress can be
                        ' reported; for example, 150000 bytes go as 65536, 65536 and 18928.
                        Dim count As Integer = Math.Min(Connection.BufferSize, body.Length - offset)
                        requestStream.Write(body, offset, count)
                        offset += count
                        m_bytesSent += count
                        If m_trafficupdater IsNot Nothing Then m_trafficupdater.BytesSending(count)
                        ' Errors from SendProgress handlers are swallowed, except
                        ' BW2CancelledException, which aborts the send.
                        Try
                            RaiseEvent SendProgress(offset, body.Length)
                        Catch be As OblaTec.BW2Browser.BusinessObjects.BW2CancelledException
                            Throw
                        Catch ex As Exception
                        End Try
                    End While
                End Using
                m_webresp = DirectCast(m_webreq.GetResponse(), HttpWebResponse)
            Catch we As WebException
                ' Stays Nothing when no HTTP reply arrived, so the failover check below then
                ' depends on the socket status alone.
                Dim status As HttpStatusCode? = Nothing
                If we.Response IsNot Nothing Then status = DirectCast(we.Response, HttpWebResponse).StatusCode
                ' A request cancelled with no reply is rethrown unchanged: it is neither failed
                ' over nor wrapped.
                If we.Status = WebExceptionStatus.RequestCanceled AndAlso we.Response Is Nothing Then Throw
                ' Failover needs more than one address, a failover socket status, and either no
                ' HTTP reply or a status that IsFailoverRetryError accepts.
                If m_URLs.Length > 1 AndAlso IsFailoverError(we.Status) AndAlso (status Is Nothing OrElse IsFailoverRetryError(status.Value)) AndAlso tries < m_URLs.Length + 1 Then
                    Dim originalURL As String = m_connection_url
                    RotateURLs()
                    If m_Application IsNot Nothing Then m_Application.Portal.Trace.Log("Trying to failover to: " & m_connection_url & " (from " & originalURL & " Reason.Status=" & we.Status.ToString & ")", Nothing)
                    Continue Do
                End If
                Threading.Interlocked.Increment(GetResponseFailedCounter)
                Throw New BW2IOException("Retry 98765", we)
            End Try
            ' The latency is taken once the response headers are in, before the body is read.
            MeasureLatency(started)
            Try
                Return ReadResponse()
            Finally
                m_webresp.Close()
                m_webresp = Nothing
            End Try
        Loop
    End Function

    ''' <summary>
    ''' The time to the response headers goes to the traffic statistics, at most once a second.
    ''' </summary>
    Private Sub MeasureLatency(ByVal startedTimestamp As Long)
        Dim now As Long = DateTime.UtcNow.Ticks
        If now - Threading.Interlocked.Read(m_LastMeasurementTicks) < MinMeasurementIntervalTicks Then Return
        Threading.Interlocked.Exchange(m_LastMeasurementTicks, now)
        ' The timestamp difference becomes milliseconds; for example, a difference equal to a
        ' quarter of Frequency gives 250 ms.
        Dim ms As Double = (Stopwatch.GetTimestamp() - startedTimestamp) * 1000.0 / Stopwatch.Frequency
        If m_trafficupdater IsNot Nothing Then m_trafficupdater.AddConnectionLatency(ms)
        tsConnectionStatistics.TraceEvent(TraceEventType.Verbose, 0, "Latency {0:0} ms, {1} open connections", ms, ms_CurrentConnections)
    End Sub

    ''' <summary>
    ''' Reads the reply; a reply starting with the gzip signature 1F 8B is unpacked, and a reply in
    ''' the HTML wrapper is unwrapped.
    ''' </summary>
    Private Function ReadResponse() As Byte()
        Dim raw() As Byte
        Using responseStream As Stream = m_webresp.GetResponseStream(), result As New MemoryStream
            Dim buffer(Connection.BufferSize - 1) As Byte
            Dim recvbytes As Integer = 0
            Dim len As Integer = responseStream.Read(buffer, 0, buffer.Length)
            While len > 0
                result.Write(buffer, 0, len)
                recvbytes += len
                m_bytesReceived += len
                If m_trafficupdater IsNot Nothing Then m_trafficupdater.BytesReceiving(len)
                Try
                    ' ContentLength is -1 when the length is unknown, and Math.Max turns that into
                    ' a total of 0.
                    RaiseEvent ReceiveProgress(recvbytes, CInt(Math.Max(0, m_webresp.ContentLength)))
                Catch be As OblaTec.BW2Browser.BusinessObjects.BW2CancelledException
                    Throw
                Catch ex As Exception
                End Try
                len = responseStream.Read(buffer, 0, buffer.Length)
            End While
            raw = result.ToArray
        End Using
        If UseHTMLWrapper Then
            Dim text As String = System.Text.Encoding.ASCII.GetString(raw)
            ' The reply is unwrapped only when both markers are present; otherwise the raw bytes
            ' are kept as they are.
            If text.StartsWith(EncodeHTML_Begin) AndAlso text.EndsWith(EncodeHTML_End) Then
                text = text.Substring(EncodeHTML_Begin.Length, text.Length - EncodeHTML_Begin.Length - EncodeHTML_End.Length)
                raw = Convert.FromBase64String(HttpUtility.UrlDecode(text))
            End If
        End If
        ' The check runs after unwrapping, so a gzip body inside the HTML wrapper is unpacked as
        ' well.
        If raw.Length >= 2 AndAlso raw(0) = &H1F AndAlso raw(1) = &H8B Then
            Using zipStream As New GZipStream(New MemoryStream(raw), CompressionMode.Decompress), result As New MemoryStream
                zipStream.CopyTo(result)
                raw = result.ToArray
            End Using
        End If
        Return raw
    End Function

End Class
End Namespace
