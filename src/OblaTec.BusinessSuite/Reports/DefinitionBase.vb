' Backs a report definition business item: it prepares the editing form, checks its master and
' detail SQL, and stores the report layout as text in Report_LayoutString together with a MAC in
' Report_LayoutHash. Behaviour branches on ReportEngine.GetReportType for the item's business
' object. That type picks the base types offered as report and data binder classes, whether a
' layout is handled as binary, and which template filters and file extensions apply. Layouts move
' between the property and disk through GetLayout, ChangeLayout and SaveLayoutToFile, with
' TextConverter turning bytes into text and back for Word, Excel and SpreadSheet layouts. Preview
' selections are kept per definition in user settings, and a shared helper turns a rendered report
' into a PDF attached to a new draft email.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.BusinessObjects.BusinessProperties
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Types
Imports OblaTec.BW2Browser.Tools.OfficeIntegration
Imports OblaTec.BW2Global
Imports OblaTec.BW2Global.Security
Imports System.IO

Namespace Reports
Public Class DefinitionBase
    Inherits BusinessSuiteBase

    ''' <summary>
    ''' Selects which kind of class GetBaseType and AddClasses look for: the report class itself or
    ''' the data binder that feeds it.
    ''' </summary>
    Private Enum ClassType As Integer
        Report = 1
        DataBinder = 2
    End Enum

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()
        ' Makes sure the portal's report download and local folders exist before any layout is
        ' written to or read from them.
        FileTools.AssertPathExists(ReportEngine.GetDownloadFolder(Portal), False)
        FileTools.AssertPathExists(ReportEngine.GetLocalFolder(Portal), False)
    End Sub

    Protected Overrides Sub OnLayoutComplete()
        MyBase.OnLayoutComplete()

        ' Both SQL editors are flagged as holding SQL, which is also where
        ' OnCollectIntelliSenseItems adds its placeholder group.
        Host.Control("SQLMaster").ContainsSQL = True
        Host.Control("SQLDetail").ContainsSQL = True

        ' Only ActiveReport definitions use a data binder class, so other report types fill just
        ' the report class list and hide the data binder field.
        Select Case ReportEngine.GetReportType(BusinessObject.GUID)
            Case ReportEngine.ReportType.ActiveReport
                AddClasses(Properties("Report_Classname"), ClassType.Report)
                AddClasses(Properties("Report_DataBinderClassname"), ClassType.DataBinder)
            Case Else
                AddClasses(Properties("Report_Classname"), ClassType.Report)
                If Properties.Exists("Report_DataBinderClassname") Then
                    ' Hiding is best effort; any failure, for instance when no control is bound to
                    ' the property, is swallowed so the layout still completes.
                    Try
                        Properties("Report_DataBinderClassname").FindControl.Visible = False
                    Catch
                    End Try
                End If
        End Select
    End Sub

    Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
        MyBase.OnPropertyChanged(sender, OldValue)

        ' Runs whenever either SQL text changes, so a broken query is reported while the user
        ' edits it rather than when the report runs.
        If sender.Name = "Report_SQLMaster" OrElse sender.Name = "Report_SQLDetail" Then
            Try
                ' The SQL is neutralised by GetDefinitionSQL first, so running it through GetTable
                ' only checks that it parses and executes.
                Dim SQL As String = GetDefinitionSQL(sender.Value, Me, Properties("Report_BusinessObject_ID").Value)
                If SQL <> "" Then GetTable(SQL) 'we don't want to reset sql fields
            Catch ex As Exception
                ' The failure is both logged and shown, with the localized "could not load data"
                ' caption followed by the database message.
                Portal.Trace.Log(ex, Me)
                MsgBox(GetCaptionByKey("GridCouldNotLoadData") & ControlChars.NewLine & ex.Message, "Prime", Forms.MessageBoxStyle.Exclamation)
            End Try
        End If
    End Sub

    Public Overrides Sub OnCollectIntelliSenseItems(ByVal ispc As Forms.IntelliSensePropertyCollector)
        MyBase.OnCollectIntelliSenseItems(ispc)

        'helper for selected items
        ispc.AddGroup("Special", "Special", "")
        ' Each entry inserts a placeholder token that GetDefinitionSQL replaces with 0 when the
        ' SQL is checked.
        ispc.Add("SelectedItemIDs", "SelectedItemIDs", "[{SelectedItemIDs}]", "Special")
        ispc.Add("SelectedItemIDs2", "SelectedItemIDs2", "[{SelectedItemIDs2}]", "Special")
        ispc.Add("SelectedItemIDs3", "SelectedItemIDs3", "[{SelectedItemIDs3}]", "Special")
        ispc.Add("ReportSubQuery", "ReportSubQuery", "[{ReportSubQuery}]", "Special")
        ispc.Add("ReportDateFrom", "ReportDateFrom", "[{ReportDateFrom}]", "Special")
        ispc.Add("ReportDateUntil", "ReportDateUntil", "[{ReportDateUntil}]", "Special")
        ispc.Add("ReportCompanyID", "ReportCompanyID", "[{ReportCompanyID}]", "Special")
        ispc.Add("ReportCompanyID", "ReportAccountCodeFrom", "[{ReportAccountCodeFrom}]", "Special")
        ispc.Add("ReportCompanyID", "ReportAccountCodeUntil", "[{ReportAccountCodeUntil}]", "Special")

    End Sub

    ''' <summary>
    ''' Returns the base type that candidate classes must derive from, or Nothing when the report
    ''' type has no class of that kind. For Excel, Word, HTML and SpreadSheet the DataBinder case is
    ''' empty, so a data binder request yields Nothing and its list holds only the blank entry.
    ''' </summary>
    Private Function GetBaseType(ByVal ClassType As ClassType) As Type
        Dim Result As Type = Nothing

        Select Case ReportEngine.GetReportType(BusinessObject.GUID)
            Case ReportEngine.ReportType.ActiveReport
                Select Case ClassType
                    Case ClassType.Report : Result = GetType(ActiveReport.Reports.ReportBase)
                    Case ClassType.DataBinder : Result = GetType(ActiveReport.DataBinder)
                End Select
            Case ReportEngine.ReportType.Excel
                Select Case ClassType
                    Case ClassType.DataBinder
                    Case ClassType.Report : Result = GetType(BusinessSuite.Reports.Excel.Reports.ReportBase)
                End Select
            Case ReportEngine.ReportType.Word
                Select Case ClassType
                    Case ClassType.DataBinder
                    Case ClassType.Report : Result = GetType(BusinessSuite.Reports.Word.Reports.ReportBase)
                End Select
            Case ReportEngine.ReportType.HTML
                Select Case ClassType
                    Case ClassType.DataBinder
                    Case ClassType.Report : Result = GetType(BusinessSuite.Reports.HTML.Reports.ReportBase)
                End Select
            Case ReportEngine.ReportType.SpreadSheet
                Select Case ClassType
                    Case ClassType.DataBinder
                    Case ClassType.Report : Result = GetType(BusinessSuite.Reports.SpreadSheet.Reports.ReportBase)
                End Select
        End Select

        Return Result
    End Function

    ''' <summary>
    ''' Fills the property's drop-down with matching class names while keeping the current value,
    ''' and warns if that value is not among them.
    ''' </summary>
    Private Sub AddClasses(ByVal p As BusinessProperty, ByVal ClassType As ClassType)
        Dim ClassName As String = p.Value

        ' With a non-strict list the property can keep a stored class name that is no longer
        ' offered, which is the case the warning below reports.
        p.ListStrict = False
        p.ListItems = GetClassNamesList(GetBaseType(ClassType))

        If ClassName <> "" Then
            ' The value read before the list was replaced is assigned back to the property.
            p.Value = ClassName
            'If not found give warning
            If Not p.ListItems.KeyExists(ClassName) Then
                Dim sMsg As String = GetCaptionByKey("ClassDoesNotExist")
                ' The localized message carries a [{ClassName}] token that is swapped,
                ' case-insensitively, for the missing name.
                sMsg = Replace(sMsg, "[{ClassName}]", ClassName, , , CompareMethod.Text)
                MsgBox(sMsg, "Prime", Forms.MessageBoxStyle.Exclamation)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a list of full type names from the business items assembly that can be assigned to
    ''' BaseType, headed by a blank entry so no class can be chosen.
    ''' </summary>
    Private Function GetClassNamesList(ByVal BaseType As Type) As ListItems
        Dim li As New ListItems(False)
        li.Add("", "")
        If Not BaseType Is Nothing Then
            ' Only types returned by Application.BusinessItems().GetTypes() are candidates; a base
            ' type in that assembly matches itself and is listed too.
            Dim lTypes() As Type = Application.BusinessItems().GetTypes()
            For Each T As Type In lTypes
                If BaseType.IsAssignableFrom(T) Then
                    li.Add(T.FullName, T.FullName)
                End If
            Next
        End If
        ' The blank entry makes the count one higher than the number of classes, so sorting only
        ' happens when at least two class names were found.
        If li.Count > 2 Then
            li.Sort()
        End If
        li.Item(0).Selected = True
        Return li
    End Function

    ''' <summary>
    ''' Turns definition SQL into a form that can be executed for checking: it adds the condition
    ''' 0=1 to the WHERE part and replaces every report placeholder with 0. For example "SELECT *
    ''' FROM T WHERE ID IN ([{SelectedItemIDs}])" becomes an IN (0) query that also carries 0=1.
    ''' Blank or whitespace-only input returns "" and the caller skips the check.
    ''' </summary>
    Public Shared Function GetDefinitionSQL(ByVal SQL As String, ByVal BItem As BusinessObjects.BusinessItem, ByVal ReportBOID As Long) As String
        If SQL = "" OrElse SQL.Trim = "" Then Return ""
        SQL = TableUtilities.InsertIntoWherePart(SQL, "0=1")

        ' Replacements use CompareMethod.Text, so tokens match regardless of case; the closing
        ' "}]" keeps [{SelectedItemIDs}] from matching inside [{SelectedItemIDs2}].
        SQL = Replace(SQL, "[{SelectedItemIDs}]", "0", , , CompareMethod.Text)
        SQL = Replace(SQL, "[{SelectedItemIDs2}]", "0", , , CompareMethod.Text)
        SQL = Replace(SQL, "[{SelectedItemIDs3}]", "0", , , CompareMethod.Text)
        SQL = Replace(SQL, "[{Item_ID}]", "0", , , CompareMethod.Text)
        SQL = Replace(SQL, "[{ReportSubQuery}]", "0", , , CompareMethod.Text)
        SQL = Replace(SQL, "[{ReportDateFrom}]", "0", , , CompareMethod.Text)
        SQL = Replace(SQL, "[{ReportDateUntil}]", "0", , , CompareMethod.Text)
        SQL = Replace(SQL, "[{ReportCompanyID}]", "0", , , CompareMethod.Text)
        SQL = Replace(SQL, "[{ReportAccountCodeFrom}]", "0", , , CompareMethod.Text)
        SQL = Replace(SQL, "[{ReportAccountCodeUntil}]", "0", , , CompareMethod.Text)
        SQL = Replace(SQL, "[{ReportAsPdf}]", "0", , , CompareMethod.Text)

        ' Other tokens are resolved through the item's ReplaceSQL with the data binder's extra
        ' replacements for that business object; with a business object ID of 0 they are left in
        ' place.
        If ReportBOID <> 0 Then
            SQL = BItem.ReplaceSQL(SQL, True, ActiveReport.DataBinder.GetAdditionalReplacements(BItem.Portal, ReportBOID), False)
        End If

        Return SQL
    End Function

    ''' <summary>
    ''' Stores the IDs as one comma-separated string under the key GUID &amp; "_IDs"; for example
    ''' {5, 12} is stored as "5,12".
    ''' </summary>
    Friend Overloads Sub SaveIDs(ByVal IDs() As Long)
        Dim ids_String As String = ""
        For i As Integer = 0 To IDs.GetUpperBound(0)
            If ids_String <> "" Then ids_String = ids_String & ","
            ids_String = ids_String & CStr(IDs(i))
        Next
        UserSettings.SetValue(GUID & "_IDs", ids_String)
    End Sub

    ''' <summary>
    ''' Reverses SaveIDs by splitting the stored string on commas and converting each part with
    ''' CLng; with no stored key it returns an empty array.
    ''' </summary>
    Friend Overloads Function LoadIDs() As Long()
        Dim IDs() As Long = New Long() {}
        If UserSettings.KeyExists(GUID & "_IDs") Then
            Dim ids_String_Array() As String = Split(UserSettings.GetString(GUID & "_IDs"), ",")
            ReDim IDs(ids_String_Array.GetUpperBound(0))
            For i As Integer = 0 To ids_String_Array.GetUpperBound(0)
                IDs(i) = CLng(ids_String_Array(i))
            Next
        End If
        Return IDs
    End Function

    ''' <summary>
    ''' Exposes the base class's user settings to other Friend code in this assembly under the same
    ''' name.
    ''' </summary>
    Friend ReadOnly Property UserSettings() As IUserSetting
        Get
            Return MyBase.UserSettings
        End Get
    End Property

    ''' <summary>
    ''' Creates an empty Word or Excel file named Test in the target file's folder, stores its bytes
    ''' as the layout, saves the item and deletes the file. For report types other than Word and
    ''' Excel no file is created here, so the result is Nothing unless a file already exists at the
    ''' extensionless Test path.
    ''' </summary>
    Private Function InitializeBinaryReport(ByVal FileName As String) As Byte()
        Dim TestFile As String = Path.GetDirectoryName(FileName) & "\Test"

        Select Case ReportEngine.GetReportType(BusinessObject.GUID)
            Case ReportEngine.ReportType.Word
                Dim Document As OfficeIntegration.Word.Document = Nothing
                Try
                    TestFile &= ".doc"
                    Document = New OfficeIntegration.Word.Document(Portal, TestFile, AccessMethod.CreateOrOverride)
                    ' Closing with True keeps the new document on disk so its bytes can be read
                    ' below; on failure the document is closed with False and the error is traced.
                    Document.Close(True)
                    Document = Nothing
                Catch ex As Exception
                    If Not Document Is Nothing Then
                        Document.Close(False)
                        Document = Nothing
                    End If
                    Trace(ex)
                End Try

            Case ReportEngine.ReportType.Excel
                Dim Document As OfficeIntegration.Excel.Workbook = Nothing
                Try
                    TestFile &= ".xls"
                    Document = New OfficeIntegration.Excel.Workbook(Portal, TestFile, AccessMethod.CreateOrOverride)
                    Document.Close(True)
                    Document = Nothing
                Catch ex As Exception
                    If Not Document Is Nothing Then
                        Document.Close(False)
                        Document = Nothing
                    End If
                    Trace(ex)
                End Try
        End Select

        Dim Result() As Byte = Nothing

        If File.Exists(TestFile) Then
            Result = FileManager.GetFileBytes(TestFile)
            ' The bytes become text so they fit the layout property; ChangeLayout also updates the
            ' hash before Save persists both.
            ChangeLayout(TextConverter.ByteArrayToText(Result))
            Save()
            FileFunctions.DeleteFile(TestFile)
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Excel, Word and SpreadSheet layouts are stored as converted bytes; ActiveReport and HTML
    ''' layouts are plain text.
    ''' </summary>
    Friend Function IsBinaryFile() As Boolean
        Dim ReportType As ReportEngine.ReportType = ReportEngine.GetReportType(BusinessObject.GUID)
        Return (ReportType = ReportEngine.ReportType.Excel OrElse ReportType = ReportEngine.ReportType.Word OrElse ReportType = Reports.ReportEngine.ReportType.SpreadSheet)
    End Function

    ''' <summary>
    ''' FileMode.Create truncates any existing file, so when the binary conversion returns Nothing
    ''' the target is left empty. Text layouts are written as UTF-8.
    ''' </summary>
    Public Shared Sub SaveLayoutToFile(ByVal Filename As String, ByVal XML As String, ByVal IsBinaryFile As Boolean)
        Using Stream As New FileStream(Filename, FileMode.Create, FileAccess.Write)
            If IsBinaryFile Then
                Dim b_array() As Byte = TextConverter.TextToByteArray(XML)
                If Not b_array Is Nothing Then
                    Stream.Write(b_array, 0, b_array.Length)
                End If
            Else
                Using sw As New StreamWriter(Stream, System.Text.Encoding.UTF8)
                    sw.Write(XML)
                End Using
            End If
        End Using
    End Sub

    Public Sub SaveLayoutToFile(ByVal Filename As String)
        Using Stream As New FileStream(Filename, FileMode.Create, FileAccess.Write)
            If IsBinaryFile() Then
                Dim b_array() As Byte = TextConverter.TextToByteArray(Properties("Report_LayoutString").Value)
                ' An empty binary layout is first replaced by a freshly created empty Word or
                ' Excel template, which is also saved into the item.
                If b_array Is Nothing Then b_array = InitializeBinaryReport(Filename) 'saves empty template

                If Not b_array Is Nothing Then
                    Stream.Write(b_array, 0, b_array.Length)
                End If

            Else
                Using sw As New StreamWriter(Stream, System.Text.Encoding.UTF8)
                    sw.Write(Properties("Report_LayoutString").Value)
                End Using
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Inverse of SaveLayoutToFile: binary files are read as bytes and converted to text, while
    ''' text files are read whole with FileShare.Read so other readers are not blocked.
    ''' </summary>
    Public Shared Function GetLayout(ByVal FromFile As String, ByVal IsBinaryFile As Boolean) As String
        Dim Result As String = ""

        If IsBinaryFile Then
            Result = TextConverter.ByteArrayToText(FileManager.GetFileBytes(FromFile))
        Else
            Using fs As New FileStream(FromFile, FileMode.Open, FileAccess.Read, FileShare.Read), sr As New StreamReader(fs)
                Result = sr.ReadToEnd
            End Using
        End If

        Return Result
    End Function

    ''' <summary>
    ''' The MAC of the layout text is converted to text so it can be stored beside the layout in
    ''' Report_LayoutHash.
    ''' </summary>
    Public Shared Function GetLayoutHash(ByVal Layout As String) As String
        Dim mac As CryptoProvider = New CryptoProvider
        Return TextConverter.ByteArrayToText(mac.GetMAC(Layout))
    End Function

    ''' <summary>
    ''' Layout and hash are always set together here, so the stored hash matches the stored layout.
    ''' </summary>
    Friend Sub ChangeLayout(ByVal Layout As String)
        Properties("Report_LayoutString").Value = Layout
        Properties("Report_LayoutHash").Value = DefinitionBase.GetLayoutHash(Layout)
    End Sub

    Friend Sub ChangeLayoutFromFile(ByVal FileName As String)
        ChangeLayout(GetLayout(FileName, IsBinaryFile()))
    End Sub

    ''' <summary>
    ''' Lets the user pick a template file whose filter depends on the report type and loads it as
    ''' the new layout; a cancelled dialog leaves the layout unchanged.
    ''' </summary>
    Friend Sub ChangeTemplate(Optional ByVal DialogCaptionKey As String = "")
        Dim FileName As String = ""
        Select Case ReportEngine.GetReportType(BusinessObject.GUID)
            Case ReportEngine.ReportType.Word
                FileName = FileDialog.OpenFile("", "Word Templates|*.dot;*.doc;*.dotx;*.docx;*.dotm;*.docm")
            Case ReportEngine.ReportType.Excel
                FileName = FileDialog.OpenFile("", "Excel Templates|*.xlt;*.xls;*.xltx;*.xlsx;*.xltm;*.xlsm")
            Case ReportEngine.ReportType.ActiveReport
                FileName = FileDialog.OpenFile("", "ActiveReport Templates|*.rpx")
            Case ReportEngine.ReportType.HTML
                FileName = FileDialog.OpenFile("", "HTML Files|*.html;*.htm")
            Case ReportEngine.ReportType.SpreadSheet
                FileName = FileDialog.OpenFile("", "Excel Templates|*.xlt;*.xls;*.xltx;*.xlsx;*.xltm;*.xlsm")
        End Select

        If FileName <> "" Then
            ChangeLayoutFromFile(FileName)
        End If
    End Sub

    <CallableAction()>
    Public Sub ChangeReportTemplate()
        ' An unsaved definition (ID 0) has no local or downloaded file name to write to, so
        ' nothing is done.
        If ID = 0 Then Exit Sub
        ChangeTemplate("")
        ' The item is saved even when the dialog was cancelled, and the layout is then written
        ' over the existing local file or, failing that, the downloaded file name.
        Save()
        Dim localFileName As String = ReportEngine.GetLocalFileName(Portal, ID)
        If IO.File.Exists(localFileName) = False Then
            localFileName = ReportEngine.GetDownloadedFileName(Portal, ID)
        End If
        SaveLayoutToFile(localFileName)
    End Sub

    <CallableAction()>
    Public Sub SaveReportTemplate()
        If ID = 0 Then Exit Sub
        ' The suggested file name is the item's cached medium text, or its GUID when that is
        ' empty; the extension follows the report type, and SpreadSheet gets none.
        Dim defaultFileName As String = Portal.Cache.GetItemTextMedium(ID)
        If defaultFileName = "" Then defaultFileName = GUID
        Select Case ReportEngine.GetReportType(BusinessObject.GUID)
            Case ReportEngine.ReportType.ActiveReport
                defaultFileName &= ".rpx"
            Case ReportEngine.ReportType.Excel
                defaultFileName &= ".xls"
            Case ReportEngine.ReportType.Word
                defaultFileName &= ".doc"
            Case ReportEngine.ReportType.HTML
                defaultFileName &= ".html"
        End Select

        Dim SaveAsName As String = FileDialog.SaveAsDialog(GetCaptionByKey("SaveAs"), defaultFileName, "", Nothing)
        If SaveAsName <> "" Then
            ReportEngine.DownloadReport(Me, Portal.GetItemGUIDbyID(ID), SaveAsName, False)
        End If
    End Sub

    ''' <summary>
    ''' Asks the user for the records used when previewing the report and saves their IDs through
    ''' SaveIDs.
    ''' </summary>
    <CallableAction()>
    Public Sub DefinePreviewItems()
        Try
            Dim nDimension As Object = Properties("Report_Type_Dimension_ID").Value
            If Not nDimension Is Nothing AndAlso CLng(nDimension) <> 0 Then
                ' The orientation of the chosen report type dimension decides whether one record
                ' or several are browsed.
                Dim Orientation As ReportEngine.ReportOrientation = ReportEngine.GetReportOrientation(Portal.GetItemGUIDbyID(CLng(nDimension)))
                Select Case Orientation
                    Case ReportEngine.ReportOrientation.Dataset
                        ' This local ID is the browsed record, not this definition's ID; 0 means
                        ' the browse was cancelled.
                        Dim ID As Long = Me.Browse(Portal.GetItemGUIDbyID(CLng(Properties("Report_BusinessObject_ID").Value)))
                        If ID = 0 Then Exit Sub
                        Dim IDs(0 To 0) As Long
                        IDs(0) = ID
                        SaveIDs(IDs)
                    Case ReportEngine.ReportOrientation.Selection
                        Dim IDs() As Long = Me.BrowseMultiSelect(Portal.GetItemGUIDbyID(CLng(Properties("Report_BusinessObject_ID").Value)))
                        ' An upper bound below zero means nothing was selected, so no empty list
                        ' is saved.
                        If IDs.GetUpperBound(0) < 0 Then Exit Sub
                        SaveIDs(IDs)
                End Select
            End If
        Catch ex As Exception
            ' Errors go to the user trace instead of being thrown to the caller.
            Portal.Trace.UserTrace(ex, Me)
        End Try
    End Sub

    ''' <summary>
    ''' Renders the report to a PDF in a unique temp folder, then queues a new draft email and its
    ''' attachment into one DB script and runs it. The email is opened only for a single report, not
    ''' when sending a multi-selection.
    ''' </summary>
    Public Shared Sub SendAsEmailAttachment(ByVal dbs As OblaTec.BW2Browser.Database.DBScript, ReportEngine As Reports.ReportEngine, Portal As BW2Browser.Portal, ByVal IsMultiSelect As Boolean)

        Dim EmailItem As BusinessObjects.BusinessItem = Nothing
        Try
            Dim ReportName As String = ReportEngine.GetDefaultSaveAsFileName()
            If String.IsNullOrEmpty(ReportName) Then ReportName = ReportEngine.ReportName

            'Step 1: Create a temp folder and Save the resulting report with the current renderer as a PDF at the temp location
            Dim TempFolderName As String = Portal.TempPath & "Reports\" & System.Guid.NewGuid.ToString
            If Not Directory.Exists(TempFolderName) Then Directory.CreateDirectory(TempFolderName)

            Dim sFileName As String = ""
            If Not ReportEngine Is Nothing Then
                sFileName = TempFolderName & "\" & ReportName & ".pdf"

                ReportEngine.SaveReportAs(sFileName, Reports.ReportEngine.ReportSaveType.PDF)
            End If
            If sFileName <> "" Then
                'Step 2:  Get a new unsaved Email Item and assign the Account, Subject and Attachment and save it then open it
                EmailItem = Portal.CreateItem(Portal.EmailBusinessObjectGUID, False)
                Dim subject As String = ReportEngine.GetDefaultSendAsEmailSubject
                If String.IsNullOrEmpty(subject) Then subject = ReportName
                ' The email is linked to an account only when the report was run with a
                ' Runtime_Account_ID runtime property.
                If ReportEngine.RuntimeProperties.ContainsKey("Runtime_Account_ID") Then EmailItem.Properties("Activity_Account_ID").Value = ReportEngine.RuntimeProperties("Runtime_Account_ID")
                EmailItem.Properties("Activity_Subject").Value = subject
                EmailItem.Properties("Activity_AssignedTo_Personnel_ID").Value = Portal.User.ID
                EmailItem.Properties("Activity_Status_Dimension_ID").Value = Nortavex.Business.Constants.Activities.Dimensions.EmailStatusDraft.Id

                ' The email save is queued before the attachment so the attachment created below
                ' can refer to it by UniqueId when dbs.Execute runs both.
                EmailItem.SaveAndCloseToDBScript(dbs, False)

                Dim emailid As New BusinessObjects.ResolveID(EmailItem.UniqueId, True)
                Dim docsvc As Nortavex.Business.CRM.Documents.IDocumentService = Nortavex.ContainerFactory.GetItem(Of Nortavex.Business.CRM.Documents.IDocumentService)(Nothing)
                docsvc.CreateAttachment(dbs, emailid, sFileName, 0, Nothing, Nothing, False, Nothing)
                dbs.Execute()

                If Not IsMultiSelect Then
                    Portal.OpenItem(EmailItem.GUID).Show()
                End If
            End If
            'Step3:  Done!
        Catch ex As Exception
            Portal.Trace.Log(ex, Portal)
            ' On failure the error is logged and the half-built email item is closed.
            If Not EmailItem Is Nothing Then
                EmailItem.Close()
                EmailItem = Nothing
            End If
        End Try
    End Sub

End Class
End Namespace
