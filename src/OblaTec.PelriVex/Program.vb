Imports System.IO
Imports System.Net
Imports System.Threading
Imports OblaTec.BW2Global

''' <summary>
''' Starts the server: one portal on the database of the settings, answering the client's io.bw2
''' requests over HTTP on 127.0.0.1. Settings come from the .config file; arguments of the form
''' --port=N, --portal=GUID, --connect=STRING and --dbtype=TYPE replace them.
''' </summary>
Public Module Program

    Private m_requestID As Long = 0

    Public Function Main(ByVal args() As String) As Integer
        Dim settings As My.MySettings = My.MySettings.Default
        Dim port As Integer = settings.Port
        Dim portalGuid As String = settings.PortalGuid
        Dim connectString As String = settings.ConnectString
        Dim databaseType As String = settings.DatabaseType
        For Each a As String In args
            If a.StartsWith("--port=") Then
                port = CInt(a.Substring("--port=".Length))
            ElseIf a.StartsWith("--portal=") Then
                portalGuid = a.Substring("--portal=".Length)
            ElseIf a.StartsWith("--connect=") Then
                connectString = a.Substring("--connect=".Length)
            ElseIf a.StartsWith("--dbtype=") Then
                databaseType = a.Substring("--dbtype=".Length)
            End If
        Next
        If portalGuid = "" OrElse connectString = "" Then
            BW2Global.Application.logError("No portal configured: set PortalGuid and ConnectString, or pass --portal= and --connect=.")
            Return 2
        End If

        IOHandler.ExtendedMessageHandler = New DefaultExtendedMessageHandler()
        Dim app As New Application(databaseType)
        app.AddPortal(portalGuid, connectString)

        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        BW2Global.Application.log("PelriVex serves portal " & portalGuid & " on http://127.0.0.1:" & port & "/io.bw2")
        Try
            Do
                Dim context As HttpListenerContext = listener.GetContext()
                ThreadPool.QueueUserWorkItem(Sub() Serve(app, context))
            Loop
        Finally
            listener.Close()
            app.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Answers one request: a POST to io.bw2 goes to a new IOHandler, whose answer is sent back
    ''' as it is; a GET hands out a file of the server's folder (ServeFile); anything else is not
    ''' found.
    ''' </summary>
    Friend Sub Serve(ByVal app As Application, ByVal context As HttpListenerContext)
        Dim response As HttpListenerResponse = context.Response
        Try
            Dim request As HttpListenerRequest = context.Request
            If request.HttpMethod = "GET" Then
                ServeFile(request.Url.AbsolutePath, response)
                Return
            End If
            If request.HttpMethod <> "POST" OrElse Not request.Url.AbsolutePath.EndsWith("/io.bw2", StringComparison.OrdinalIgnoreCase) Then
                response.StatusCode = 404
                Return
            End If
            Dim body() As Byte
            Using ms As New MemoryStream()
                request.InputStream.CopyTo(ms)
                body = ms.ToArray()
            End Using
            Using handler As New IOHandler()
                handler.Init(app, New ApplicationLogWriter())
                handler.Item("UserAgent") = request.UserAgent
                Try
                    Dim answer() As Byte = handler.HandleRequest(body, Interlocked.Increment(m_requestID))
                    response.ContentType = "application/octet-stream"
                    response.ContentLength64 = answer.Length
                    response.OutputStream.Write(answer, 0, answer.Length)
                Catch ex As IOHandler.RedirectException
                    response.Redirect(ex.RedirectTo)
                End Try
            End Using
        Catch ex As Exception
            BW2Global.Application.logError(ex.Message & vbNewLine & ex.StackTrace)
            Try
                response.StatusCode = 500
            Catch
            End Try
        Finally
            Try
                response.Close()
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' The web server's part: the server's folder (the program folder, where the portal installs
    ''' its files, see Portal.UploadBrowserFiles) is handed out as it is, e.g. download/Portals.xml
    ''' for the AdminConsole. A path that names no file under that folder is not found.
    ''' </summary>
    Friend Sub ServeFile(ByVal urlPath As String, ByVal response As HttpListenerResponse)
        Dim root As String = Path.GetFullPath(BW2Global.Application.StartupPath).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim file As String = Path.GetFullPath(Path.Combine(root, Uri.UnescapeDataString(urlPath).TrimStart("/"c)))
        If Not file.StartsWith(root, StringComparison.Ordinal) OrElse Not IO.File.Exists(file) Then
            response.StatusCode = 404
            Return
        End If
        Dim data() As Byte = IO.File.ReadAllBytes(file)
        response.ContentType = System.Web.MimeMapping.GetMimeMapping(file)
        response.ContentLength64 = data.Length
        response.OutputStream.Write(data, 0, data.Length)
    End Sub
End Module
