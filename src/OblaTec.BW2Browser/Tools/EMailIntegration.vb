' Runs an external protocol-handler executable, found under the application's startup folder, to
' register, unregister or query the mail, appointment and reference handlers, and turns its exit
' codes into booleans or exceptions. It also reads line-based pickup files from a per-instance
' directory. ReadPickupFile retries while a file is locked, GetEMail treats the first line as a
' mailto URI and later lines as attachment paths, and SplitEmailAddresses normalizes recipient
' lists. InsertIntoEmailText converts RTF, formatted or plain text to HTML and places it inside an
' existing message body.
Imports System.IO
Imports System.Net.Mail
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Web

Namespace Tools
''' <summary>
''' Every member is shared and the class keeps no state. Each call into the external tool goes
''' through ExecuteIntegrationExe.
''' </summary>
Public Class EMailIntegration

    ''' <summary>
    ''' The register and unregister methods accept exit code 0 or 1 as success. Anything above 1
    ''' throws, including the 2 returned when the tool is absent. The guid is appended to the
    ''' command line without quoting.
    ''' </summary>
    Public Shared Sub RegisterMailClient(guid As String)
        If ExecuteIntegrationExe("/registermail " & guid, True) > 1 Then
            Throw New Exception("Failed to register mail handler")
        End If
    End Sub

    Public Shared Sub RegisterPrimeRef()
        If ExecuteIntegrationExe("/registerref", True) > 1 Then
            Throw New Exception("Failed to register prime reference handler")
        End If
    End Sub

    Public Shared Sub RegisterAppointmentClient(guid As String)
        If ExecuteIntegrationExe("/registerical " & guid, True) > 1 Then
            Throw New Exception("Failed to register appointment handler")
        End If
    End Sub

    Public Shared Sub UnregisterMailClient()
        If ExecuteIntegrationExe("/unregistermail", True) > 1 Then
            Throw New Exception("Failed to unregister mail handler")
        End If
    End Sub

    Public Shared Sub UnregisterPrimeRef()
        If ExecuteIntegrationExe("/unregisterref", True) > 1 Then
            Throw New Exception("Failed to unregister prime reference handler")
        End If
    End Sub

    Public Shared Sub UnregisterAppointmentClient()
        If ExecuteIntegrationExe("/unregisterical", True) > 1 Then
            Throw New Exception("Failed to unregister appointment handler")
        End If
    End Sub

    ''' <summary>
    ''' The query methods run without elevation. Exit code 0 maps to False, 1 maps to True, and
    ''' anything above 1 throws.
    ''' </summary>
    Public Shared Function IsRegisteredMailClient() As Boolean
        Dim result = ExecuteIntegrationExe("/isregisteredmail", False)
        If result > 1 Then
            Throw New Exception("Failed to retrieve handler registration information")
        End If

        Return result <> 0
    End Function

    Public Shared Function IsRegisteredPrimeRef() As Boolean
        Dim result = ExecuteIntegrationExe("/isregisteredref", False)
        If result > 1 Then
            Throw New Exception("Failed to retrieve handler registration information")
        End If

        Return result <> 0
    End Function

    Public Shared Function IsRegisteredAppointmentClient() As Boolean
        Dim result = ExecuteIntegrationExe("/isregisteredical", False)
        If result > 1 Then
            Throw New Exception("Failed to retrieve handler registration information")
        End If

        Return result <> 0
    End Function

    ''' <summary>
    ''' The same existence check gates ExecuteIntegrationExe, so False here means every register or
    ''' query call will fail.
    ''' </summary>
    Public Shared Function IsIntegrationPresent() As Boolean
        Return Not IsNothing(GetFileNameIfExisting)
    End Function

    Private Shared Function GetFileNameIfExisting() As String
        Dim fileName As String = Path.Combine(Portal.CurrentInstance.Application.StartupPath, "Common\ProtocolHandler\NortavexProtocolsHandler.exe")
        If File.Exists(fileName) Then
            Return fileName
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Builds StartupPath\Common\ProtocolHandler\EMailPickup\&lt;instance GUID&gt; and creates it
    ''' if needed. It returns Nothing when creation fails, so callers must check for Nothing.
    ''' </summary>
    Public Shared Function GetEnsuredMailFileDirectory() As String
        Dim dirPath As String = Path.Combine(Portal.CurrentInstance.Application.StartupPath, "Common\ProtocolHandler")

        dirPath = Path.Combine(dirPath, "EMailPickup")

        dirPath = Path.Combine(dirPath, Portal.CurrentInstance.GUID)

        If Not Directory.Exists(dirPath) Then
            Try
                Directory.CreateDirectory(dirPath)
            Catch ex As Exception
                Return Nothing
            End Try
        End If

        Return dirPath
    End Function

    ''' <summary>
    ''' Only an IOException triggers a retry, after a 100 ms pause; other exceptions propagate. A
    ''' successful read leaves the loop with intTry still 5. Five failures in a row bring intTry to
    ''' 0, and then the method throws.
    ''' </summary>
    Public Shared Function ReadPickupFile(strFileName As String) As String()
        Dim ListResult As New List(Of String)
        Dim intTry As Integer = 5

        Do
            Try
                Using sr As StreamReader = File.OpenText(strFileName)
                    Do While sr.Peek() >= 0
                        ListResult.Add(sr.ReadLine())
                    Loop
                End Using
            Catch e As IOException 'Catch only io exceptions (file is locked)
                Thread.Sleep(100)
                GoTo Tryagain
            End Try
            Exit Do

Tryagain:
            intTry -= 1
        Loop Until intTry <= 0

        If intTry <= 0 Then
            Throw New IOException("Failed to open the file in 5 attempts")
        End If
        Return ListResult.ToArray()
    End Function

    ''' <summary>
    ''' The first line is parsed as a mailto URI into To, Subject, Body, CC and BCC. Each later line
    ''' up to the first blank one becomes an entry in Files.
    ''' </summary>
    Public Shared Function GetEMail(strFileName As String) As EMail
        Dim objLines As String()
        Dim objResult As New EMail
        Dim ListFiles As New List(Of String)
        Dim intState As Integer = 0

        objLines = ReadPickupFile(strFileName)

        objResult.ToEmailAddress = String.Empty
        objResult.Subject = String.Empty
        objResult.Body = String.Empty

        For Each strLine In objLines
            ' A blank line ends parsing, so any lines after it are ignored.
            If strLine.Length = 0 Then
                Exit For
            End If

            'Process lines
            If intState = 0 Then
                Do
                    ' The prefix check is case-sensitive. A first line without "mailto:" leaves
                    ' the defaults in place but still advances intState, so the lines after it are
                    ' still taken as files.
                    If strLine = "" OrElse strLine.StartsWith("mailto:") = False Then
                        Exit Do
                    End If

                    strLine = strLine.Substring("mailto:".Length)
                    Dim strParts As String() = strLine.Split({"?"c})

                    Dim intIndex As Integer = 0
                    If strParts.Length = 0 Then
                        Exit Do
                    End If

                    Dim strRecipients As String = HttpUtility.UrlDecode(strParts(intIndex))

                    'Handles mailto:mail@provider.com? and mailto:mail@provider.com?subject=test according to RFC 2368
                    'Handles mailto:mail@provider.com and mailto:?to=mail@provider.com in a graceful way
                    'Does not handle mailto:?cc=mail1@provider.com&to=mail2@provider.com,mail3@provider.com correctly
                    objResult.ToEmailAddress = Join(SplitEmailAddresses(strRecipients, False), ";")
                    If strParts.Length > intIndex + 1 Then
                        ' Addresses from a "to" argument are appended after those from the path,
                        ' separated by ";". CC and BCC stay Nothing when their arguments are
                        ' absent.
                        Dim ArgsCol As System.Collections.Specialized.NameValueCollection = HttpUtility.ParseQueryString(strParts(intIndex + 1))
                        If Not ArgsCol("subject") Is Nothing Then objResult.Subject = ArgsCol("subject")
                        If Not ArgsCol("body") Is Nothing Then objResult.Body = ArgsCol("body")

                        'Just in case "to" was used instead of recipient in the address
                        'To doesn't have to be url encoded
                        strRecipients = ArgsCol("to")
                        If Not String.IsNullOrEmpty(strRecipients) Then objResult.ToEmailAddress &= If(String.IsNullOrEmpty(objResult.ToEmailAddress), "", ";") & Join(SplitEmailAddresses(strRecipients, False), ";")

                        strRecipients = ArgsCol("cc")
                        If Not String.IsNullOrEmpty(strRecipients) Then objResult.CCEmailAddress = Join(SplitEmailAddresses(strRecipients, False), ";")

                        strRecipients = ArgsCol("bcc")
                        If Not String.IsNullOrEmpty(strRecipients) Then objResult.BCCEmailAddress = Join(SplitEmailAddresses(strRecipients, False), ";")
                    End If
                    Exit Do
                Loop
            Else
                ListFiles.Add(strLine)
            End If

            intState += 1
        Next

        objResult.Files = ListFiles.ToArray()
        Return objResult
    End Function

    Public Shared Function SplitEmailAddresses(s As String, Optional throwOnError As Boolean = False) As String()
        If String.IsNullOrEmpty(s) Then Return {}

        Dim result As New List(Of String)

        For Each val As String In (From m As Match In Regex.Matches(s, "(""[^""]*""|[^,^;])+") Select v = m.Value.Trim Where Not String.IsNullOrEmpty(v)).ToArray
            Try
                Dim address As New MailAddress(val)
                result.Add(address.Address)
            Catch ex As Exception
                If throwOnError Then Throw
            End Try
        Next

        Return result.ToArray
    End Function

    ''' <summary>
    ''' Example: "C:\a\b\c" with intTimes 1 gets a trailing backslash, and its directory name
    ''' "C:\a\b\c" splits into 4 parts. The first 3 parts are kept, giving "C:\a\b\". An intTimes
    ''' larger than the part count returns the input with the trailing backslash added.
    ''' </summary>
    Private Shared Function DirectoryStepBack(strDirectory As String, intTimes As Integer) As String
        Dim strResult As String = ""
        Dim strSplit As String()

        If strDirectory.EndsWith("\") = False Then
            strDirectory &= "\"
        End If

        strSplit = Path.GetDirectoryName(strDirectory).Split("\"c)

        'Step back in directory
        If intTimes > strSplit.Length Then
            strResult = strDirectory
        Else
            For I As Integer = 1 To strSplit.Length - intTimes
                strResult &= strSplit(I - 1) & "\"
            Next
        End If

        Return strResult
    End Function

    ''' <summary>
    ''' Elevation through the "runas" verb is requested only when asAdmin is True and the process is
    ''' not already an administrator. The method waits up to 10 seconds for the tool to exit.
    ''' </summary>
    Private Shared Function ExecuteIntegrationExe(params As String, asAdmin As Boolean) As Integer
        Dim strFileName As String = GetFileNameIfExisting()

        If IsNothing(strFileName) = False Then
            Dim procStart As New ProcessStartInfo(strFileName, params)

            If asAdmin = True AndAlso IsAdmin() = False Then
                procStart.UseShellExecute = True
                procStart.Verb = "runas"
            End If

            Using proc As Process = Process.Start(procStart)
                proc.WaitForExit(10000)
                Return proc.ExitCode
            End Using
        End If

        Return 2 'ERROR_FILE_NOT_FOUND
    End Function

    Public Shared Function IsAdmin() As Boolean
        Dim Id As System.Security.Principal.WindowsIdentity = System.Security.Principal.WindowsIdentity.GetCurrent()
        Dim Principal As System.Security.Principal.WindowsPrincipal = New System.Security.Principal.WindowsPrincipal(Id)
        Return Principal.IsInRole(System.Security.Principal.WindowsBuiltInRole.Administrator)
    End Function

    ''' <summary>
    ''' Returns ExistingText unchanged when TextToInsert is empty. An empty ExistingText returns the
    ''' raw insert wrapped by MakeHTML. Otherwise the insert is converted according to its format
    ''' and placed after an insertion point in the existing HTML.
    ''' </summary>
    Public Shared Function InsertIntoEmailText(ExistingText As String, TextToInsert As String) As String
        'Nothing to insert, just return the body of the message
        If TextToInsert <> "" Then
            'Body of message is empty, set the text to be the body of the message
            If ExistingText = "" Then
                Return HtmlHelper.MakeHTML(TextToInsert)
            End If

            'Convert the text into HTML for the email
            If TextToInsert.StartsWith("{\rtf") Then
                TextToInsert = TextConverter.RTFToHTML(TextToInsert)
            ElseIf FormattedTextConverter.IsBw2Html(TextToInsert) Then
                TextToInsert = FormattedTextConverter.GetHtmlBody(TextToInsert)
            Else
                ' Plain text example: "a" CRLF "b<" becomes "<p>a</br>b&lt;</p>". CR, LF and CRLF
                ' all count as one line break.
                TextToInsert = "<p>" & Replace(HttpUtility.HtmlEncode(Replace(Replace(TextToInsert, vbCrLf, vbLf), vbCr, vbLf)), vbLf, "</br>") & "</p>"
            End If

            'Add the text to the start of the message body
            Dim strResult As String = ""
            ' Appending "" turns a missing registry value into an empty string. A non-empty value
            ' is used as the insertion marker, and the body-tag pattern is the fallback whenever
            ' that insertion returns "".
            Dim TagAfter As String = Portal.CurrentInstance.RegistryEntry("5d641507-bdd4-4088-b741-fd2571b151d2") & ""
            If TagAfter = "" Then
                strResult = HtmlHelper.InsertHTMLPartAfter(ExistingText, TextToInsert, "<body[^>]*>", False, False)
            Else
                strResult = HtmlHelper.InsertHTMLPartAfter(ExistingText, TextToInsert, TagAfter, True, True)
                If strResult = "" Then
                    strResult = HtmlHelper.InsertHTMLPartAfter(ExistingText, TextToInsert, "<body[^>]*>", False, False)
                End If
            End If

            ' If no insertion point was found, the original text is returned. Otherwise empty
            ' paragraphs are replaced by "<br/>", ignoring case.
            If strResult <> "" Then
                Return Replace(strResult, "<p></p>", "<br/>", , , CompareMethod.Text)
            End If

        End If

        Return ExistingText
    End Function

    ''' <summary>
    ''' Filled by GetEMail. To, Subject and Body start empty, CC and BCC may remain Nothing, and
    ''' multiple addresses are joined with ";".
    ''' </summary>
    Public Structure EMail
        Public ToEmailAddress As String
        Public CCEmailAddress As String
        Public BCCEmailAddress As String
        Public Subject As String
        Public Body As String
        Public Files As String()
    End Structure

End Class
End Namespace
