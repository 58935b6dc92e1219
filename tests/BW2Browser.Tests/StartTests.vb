Imports System.Diagnostics
Imports System.Threading

''' <summary>
''' Starts the client program the way the README does (mono out/BW2Browser.exe with
''' MONO_IOMAP=all, on the display of the test run) and works its windows with xdotool.
''' </summary>
Public Class StartTests

    Private Shared ReadOnly Root As String = FindRoot()
    Private Const PortalGuid As String = "5e0b7c1a-3d64-4f0e-9a51-2c8f4d7e6b13"

    Private Shared Function FindRoot() As String
        Dim dir As String = Path.GetDirectoryName(GetType(StartTests).Assembly.Location)
        Do Until File.Exists(Path.Combine(dir, "Suite.sln"))
            dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return dir
    End Function

    Private Shared Function StartMono(exe As String, args As String, output As Text.StringBuilder) As Process
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(Root, "out", exe) & """ " & args) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True,
            .WorkingDirectory = Path.Combine(Root, "out")}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim p As New Process With {.StartInfo = info}
        AddHandler p.OutputDataReceived, Sub(s, e) SyncLockAppend(output, e.Data)
        AddHandler p.ErrorDataReceived, Sub(s, e) SyncLockAppend(output, e.Data)
        p.Start()
        p.BeginOutputReadLine()
        p.BeginErrorReadLine()
        Return p
    End Function

    Private Shared Sub SyncLockAppend(sb As Text.StringBuilder, line As String)
        If line Is Nothing Then Return
        SyncLock sb
            sb.AppendLine(line)
        End SyncLock
    End Sub

    Private Shared Function XDoTool(args As String) As String
        Dim info As New ProcessStartInfo("xdotool", args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using p = Process.Start(info)
            Dim result = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return result.Trim()
        End Using
    End Function

    Private Shared Function WaitFor(condition As Func(Of Boolean), seconds As Integer) As Boolean
        Dim until = DateTime.Now.AddSeconds(seconds)
        Do Until condition()
            If DateTime.Now > until Then Return False
            Thread.Sleep(500)
        Loop
        Return True
    End Function

    Private Shared Function WindowShown(name As String) As Boolean
        Return XDoTool("search --onlyvisible --name """ & name & """") <> ""
    End Function

    ''' <summary>
    ''' Logs in as administrator with an empty password and returns once the program's message
    ''' about the login is shown; then answers it and cancels the next login, which ends the program.
    ''' </summary>
    Private Shared Sub LoginAndCancel(client As Process)
        Assert.True(WaitFor(Function() WindowShown("^Login - Local portal$"), 120), "no login window")
        XDoTool("type administrator")
        XDoTool("key Return")
        Assert.True(WaitFor(Function() WindowShown("^BW2Browser$"), 120), "no message after the login")
        XDoTool("key Return")
        Assert.True(WaitFor(Function() WindowShown("^Login - Local portal$"), 60), "the login was not asked again")
        XDoTool("key Escape")
        Assert.True(client.WaitForExit(60000), "the program did not end after the login was cancelled")
    End Sub

    <Fact>
    Public Sub LoginIsRefusedByThePortalServersLicenceCheck()
        Dim serverOutput As New Text.StringBuilder()
        Dim connect = Environment.GetEnvironmentVariable("PELRIVEX_CONNECT")
        If String.IsNullOrEmpty(connect) Then
            connect = "Driver={MariaDB Unicode};Socket=" & Path.Combine(Root, "src", "OblaTec.PelriVex", ".data", "mysqld.sock") & ";Database=pelrivex;User=root"
        End If
        Dim server = StartMono("OblaTec.PelriVex.exe", "--portal=" & PortalGuid & " ""--connect=" & connect & """", serverOutput)
        Try
            Assert.True(WaitFor(Function() serverOutput.ToString().Contains("PelriVex serves portal"), 120), serverOutput.ToString())
            Dim client = StartMono("BW2Browser.exe", "", New Text.StringBuilder())
            Try
                LoginAndCancel(client)
            Finally
                If Not client.HasExited Then client.Kill()
            End Try
            Dim log = serverOutput.ToString()
            Assert.Contains("User Login Request: administrator", log)
            Assert.Contains("No valid license.", log)
        Finally
            If Not server.HasExited Then server.Kill()
        End Try
    End Sub

    ''' <summary>
    ''' The framework as the start sets it up (the Application from out/, interactive, a login that
    ''' could not reach the portal): the start item's message is shown on screen with no other form
    ''' open, large enough for its text, and Return presses its OK button.
    ''' </summary>
    <Fact>
    Public Sub TheStartItemsMessageReachesTheUser()
        Dim app As New OblaTec.BW2Browser.Application(Path.Combine(Root, "out"), Path.Combine(Root, "out"))
        Try
            app.Interactive = True
            Assert.NotEqual("", app.Login(PortalGuid, "administrator", ""))
            Dim answer As OblaTec.BW2Browser.Forms.MessageBoxButton = OblaTec.BW2Browser.Forms.MessageBoxButton.Cancel
            Dim shown As New Thread(Sub() answer = app.StartItem.MsgBox("Message of the start item", "StartItemMessage"))
            shown.SetApartmentState(ApartmentState.STA)
            ' A message that never closes must not keep the runner alive.
            shown.IsBackground = True
            shown.Start()
            Assert.True(WaitFor(Function() WindowShown("^StartItemMessage$"), 60), "the message was not shown")
            Dim box = System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().Single(Function(f) f.Text = "StartItemMessage")
            Try
                Dim textWidth = System.Windows.Forms.TextRenderer.MeasureText("Message of the start item", box.Font).Width
                Assert.True(box.ClientSize.Width > textWidth AndAlso box.ClientSize.Height > 3 * box.Font.Height, "the message is too small: " & box.ClientSize.ToString())
                XDoTool("key Return")
                Assert.True(shown.Join(60000), "the message did not close on Return")
            Finally
                If shown.IsAlive Then box.Invoke(Sub() box.Close())
            End Try
            Assert.Equal(OblaTec.BW2Browser.Forms.MessageBoxButton.OK, answer)
        Finally
            app.Close()
        End Try
    End Sub

    <Fact>
    Public Sub UnreachablePortalGivesTheProgramsMessage()
        ' Nothing answers on the portal's address while this test runs alone on the port.
        Dim client = StartMono("BW2Browser.exe", "", New Text.StringBuilder())
        Try
            LoginAndCancel(client)
        Finally
            If Not client.HasExited Then client.Kill()
        End Try
    End Sub
End Class
