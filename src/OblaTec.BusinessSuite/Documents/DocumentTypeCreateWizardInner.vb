' Collects the input for a new document and then creates it, either from one or more uploaded
' local files or from the template document of a chosen document type, and optionally as an
' attachment to another item. OnCreate registers the Runtime_ properties. The change and UI-sync
' handlers keep those properties consistent, and RefreshByDocumentType loads the chosen type's row
' into m_dt and copies its defaults onto the matching properties. The save menu first runs
' CheckDataComplete; CreateDocument then takes one of four paths, decided by whether a file was
' chosen, whether m_dt holds a row, and whether Runtime_Item_ID or Runtime_CreateAsAttachment ask
' for an attachment. Standalone documents are created asynchronously through documentService,
' while attachments are built as items and saved into a transactional DBScript together with their
' links and security rows.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Application
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports Nortavex.Shared
Imports System.IO
Imports Nortavex.BW2Client.Extensions
Imports Nortavex.Business.Base
Imports Nortavex.Business.CRM.Documents
Imports Nortavex.Business.Constants
Imports Nortavex.Business.Constants.DocumentManagement


Namespace Documents

    Public Class DocumentTypeCreateWizardInner
        Inherits BusinessSuiteBase

        ''' <summary>
        ''' Holds the single row of the chosen document type, joined with its template document's
        ''' Document_Versions_AutoSave and Document_Language_Dimension_ID, and is Nothing while no
        ''' type is chosen. ChosenCreateDocumentByTemplate tests this field, and every template path
        ''' reads its row 0, so those paths depend on RefreshByDocumentType having run first.
        ''' </summary>
        Private m_dt As OblaTec.BW2Browser.Tools.Table
        ''' <summary>
        ''' Receives the ID of the created document on the attachment and template paths, and the ID
        ''' of the last file's document when several files are attached; CreateDocumentFromLocalFile
        ''' does not set it.
        ''' </summary>
        Public m_NewDocID As Long
        ''' <summary>
        ''' Becomes True once Runtime_Item_ID gets a value while it has no browse GUID. After that,
        ''' document type changes no longer replace or clear the additional item's browse target,
        ''' and SetAdditionalItem no longer changes its RequiresValue.
        ''' </summary>
        Private m_KeepAdditionalItem As Boolean = False
        ''' <summary>
        ''' Resolved once per instance from the container; it supplies the default security, creates
        ''' document links and performs the asynchronous document creation.
        ''' </summary>
        Private ReadOnly documentService As Nortavex.Business.CRM.Documents.IDocumentService = Nortavex.ContainerFactory.GetItem(Of Nortavex.Business.CRM.Documents.IDocumentService)()

        Protected Overrides Sub OnCreate()
            ' The service's default security settings seed both the team and the private dimension
            ' properties below; every property must exist before MyBase.OnCreate runs.
            Dim templateSecuritySettings As DocumentSecuritySettings = documentService.GetNewDocumentDefaultSecuritySettings()

            With Properties.Add("Runtime_Name", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString)
                ' Filled automatically from the first uploaded file's name, or from the type's
                ' DocumentType_DefaultName column through the mapping in GetRuntimeProperty.
                .RequiresValue = True
            End With
            Properties.Add("Runtime_Type", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString)
            Properties.Add("Runtime_UploadFile", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString)
            With Properties.Add("Runtime_DocumentType_ID", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID)
                .BrowseGUID = "7550dc3b-eef7-4978-bfe9-05de651354c9"
                ' The browse only offers active types whose template document exists and is not in
                ' the recycle bin; SetAdditionalItem later replaces this rule with a business
                ' object filter.
                .UserValidationRuleSQL = "DocumentType_Active=1 AND DocumentType_Template_Document_ID IS NOT NULL AND NOT EXISTS (SELECT Document_ID FROM terpDocuments WHERE Document_ID=DocumentType_Template_Document_ID AND Document_RecycleBin=1)"
            End With
            Properties.Add("Runtime_Account_ID", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID).BrowseGUID = "995837f1-b13f-4010-aef1-85d6b56b8797"
            Properties.Add("Runtime_AccountContact_ID", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID).BrowseGUID = "d21c2edb-6e2e-4e0a-a58a-9ef5ab80b4ab"
            Properties.Add("Runtime_PersonnelContact_ID", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID).BrowseGUID = "7316f2e8-b2ae-41df-a657-053080a3f79d"
            With Properties.Add("Runtime_AssignedTo_Personnel_ID", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID)
                .BrowseGUID = "bf18e7d7-ffc0-4899-bb91-76b7411fdb6e" 'Personnels.Personnel
                ' Defaults to the current user and later becomes the OwnerId of documents created
                ' through the service, and the Document_Personnel_ID of attachments.
                .Value = Portal.User.ID
            End With
            Properties.Add("Runtime_Project_ID", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID).BrowseGUID = "37fb636f-8d25-44f6-ac07-ca80c335963e"
            Properties.Add("Runtime_ProjectTask_ID", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID).BrowseGUID = "41b15e4b-6c18-4ff3-a376-4d335ce94839"
            Properties.Add("Runtime_Personnel_ID", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID).BrowseGUID = "bf18e7d7-ffc0-4899-bb91-76b7411fdb6e"

            ' FirstOrDefault yields Nothing when the defaults hold no team setting, so the ?.
            ' below leaves the team property empty and UpdateContainerSecurityTeamVisibility hides
            ' the team container.
            Dim templateTeamSecuritySetting = templateSecuritySettings.SecuritySettings.FirstOrDefault(Function(x) x.TypeId = Nortavex.Business.Constants.DocumentManagement.Dimensions.DocumentTeamSecuritySetting.Id)
            With Properties.Add("Runtime_AssignedTo_Team_ID", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID)
                .BrowseGUID = Organization.Groups.Teams.Guid
                ' The user cannot edit the team; it is set only from the defaults and is cleared
                ' by OnPropertyChanged when the private dimension leaves the custom setting.
                .ReadOnly = True
                .Value = templateTeamSecuritySetting?.ItemId
            End With

            With Properties.Add("Runtime_Private_Dimension_ID", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID)
                .BrowseGUID = "2eef78da-605a-4e5a-b8cd-79aa0adc52bf"
                .Value = templateSecuritySettings.PrivateDimensionId

                'Wenn Registry-Key gesetzt ist, soll die Sicherheit <öffentlich> nicht auswählbar sein
                If Registry.ProhibitPublicSecurity.Value Then
                    ' While the registry flag is set, the public dimension cannot be chosen.
                    .UserValidationRuleSQL = "Dimension_ID <> " & Nortavex.Business.Constants.DocumentManagement.Dimensions.DocumentSecurityPublic.Id
                End If
                ' Becomes optional again whenever RefreshByDocumentType finds no type row, because
                ' that branch relaxes every ID property.
                .RequiresValue = True
            End With
            Properties.Add("Runtime_Language_Dimension_ID", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID).BrowseGUID = "0c4ab787-2c1e-4a17-a708-9af64a2cb712"
            Properties.Add("Runtime_CompanySite_ID", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID).BrowseGUID = "148873ea-e563-40ef-9ebd-f682f95f00f3"
            Properties.Add("Runtime_Subject", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString)
            Properties.Add("Runtime_DeleteLocalFiles", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
            ' Starts without a browse GUID, so the control stays hidden until SetAdditionalItem
            ' gives it a target. A non-zero value sends CreateDocument down an attachment path.
            Properties.Add("Runtime_Item_ID", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID)
            ' The key MySaveAndClose is what OnMenuItemClick reacts to; the menu is placed on the
            ' toolbar in OnFillToolBar.
            Menus.Add("MySaveAndClose", "CreateNewDocument", "disk", "")
            ' False by default; when True, a document is created as an attachment even when no
            ' parent item is set.
            Properties.Add("Runtime_CreateAsAttachment", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean).Value = False
            MyBase.OnCreate()
        End Sub

        Protected Overrides Sub OnFillToolBar()
            MyBase.OnFillToolBar()
            Host.ToolBar.Add(Menus("MySaveAndClose"), True)
        End Sub

        Protected Overrides Sub OnSyncUIState(ByVal reason As OblaTec.BW2Browser.BusinessObjects.BusinessProperty)
            MyBase.OnSyncUIState(reason)

            ' Only syncs caused by a specific property need handling here.
            If Not reason Is Nothing Then
                Select Case reason.Name
                    Case "Runtime_UploadFile"
                        ' While a file is selected, every control on PageCommon is disabled,
                        ' because the uploaded file then supplies the name and type; clearing the
                        ' selection enables them again.
                        Dim colls As OblaTec.BW2Browser.Forms.PageControls = Host.Page("ContainerCommon", "PageCommon").Controls
                        For i As Integer = 0 To colls.Count - 1
                            colls(i).Enabled = reason.IsEmpty
                        Next
                    Case "Runtime_DocumentType_ID", "Runtime_Item_ID"
                        ' A type or item change can change the item's browse GUID, which decides
                        ' whether the item control is shown and what caption it carries.
                        CheckAdditionalItemVisibility()
                End Select
            End If
        End Sub

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()

            ' Any exception during layout is swallowed, so the wizard still opens.
            Try
                CheckAdditionalItemVisibility()
                ' When the wizard is opened under a DocumentType item and no type is preset, the
                ' parent's ID is preselected; the Runtime_DocumentType_ID case in
                ' OnPropertyChanged then loads that type's defaults.
                If CLng(Properties("Runtime_DocumentType_ID").Value) = 0 AndAlso Not Parent Is Nothing Then
                    If TypeOf (Parent) Is DocumentType Then
                        Properties("Runtime_DocumentType_ID").Value = Parent.ID
                    End If
                End If
            Catch

            End Try

        End Sub

        Protected Overrides Sub OnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)
            If sender.Name = "ButtonUpload" AndAlso e.Name = "Click" Then
                Dim files() As String = OblaTec.BW2Browser.Tools.FileDialog.OpenFiles()
                ' A Nothing result leaves the previous selection as it was, while an empty array
                ' clears it.
                If Not files Is Nothing Then
                    If files.Length > 0 Then
                        ' Several paths are stored as one ';'-joined string, for example
                        ' "C:\a\x.docx;C:\a\y.pdf"; OnPropertyChanged and CreateDocument split it
                        ' again.
                        Properties("Runtime_UploadFile").Value = Join(files, ";")
                    Else
                        Properties("Runtime_UploadFile").Value = ""
                    End If
                End If
            End If
            MyBase.OnControlEvent(sender, e)
        End Sub

        Protected Overrides Sub OnPropertyChanged(ByVal sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, ByVal OldValue As Object)
            MyBase.OnPropertyChanged(sender, OldValue)

            Select Case sender.Name
                Case "Runtime_DocumentType_ID"
                    RefreshByDocumentType()
                Case "Runtime_Item_ID"
                    ' Only a value that arrives while no browse target is set, such as an item
                    ' preset by the caller, pins the additional item. Its own business object then
                    ' becomes the browse target.
                    If Not CLng(sender.Value) = 0 AndAlso sender.BrowseGUID = "" Then
                        m_KeepAdditionalItem = True
                        SetAdditionalItem(Portal.GetItemBOGUID(CLng(sender.Value)))
                    End If
                Case "Runtime_UploadFile"
                    If Not sender.IsEmpty Then
                        ' Only the first path decides the name and type. For
                        ' "C:\docs\Report.Final.docx;…", Name gives "Report.Final.docx" and
                        ' Extension ".docx", so Runtime_Name becomes "Report.Final" and
                        ' Runtime_Type ".docx".
                        Dim fi As System.IO.FileInfo = New System.IO.FileInfo(Split(CStr(sender.Value), ";")(0))
                        Properties("Runtime_Name").Value = fi.Name.Substring(0, fi.Name.Length - fi.Extension.Length)
                        Properties("Runtime_Type").Value = fi.Extension.ToLower(System.Globalization.CultureInfo.InvariantCulture)
                        ' Clearing the type makes uploading and templating mutually exclusive; the
                        ' resulting refresh sets m_dt to Nothing.
                        Properties("Runtime_DocumentType_ID").Value = Nothing
                    End If
                Case "Runtime_Private_Dimension_ID"
                    ' A team only applies to the custom security setting, so any other choice
                    ' drops the team and, through the team's change case, hides its container.
                    If sender.ValueAsInt64 <> Nortavex.Business.Constants.DocumentManagement.Dimensions.DocumentSecurityCustom.Id Then
                        Properties("Runtime_AssignedTo_Team_ID").ManagedValue = Nothing
                    End If

                Case "Runtime_AssignedTo_Team_ID"
                    ' Host is checked because property changes can happen before the form exists.
                    If Host IsNot Nothing AndAlso Host.Container("ContainerSecurityTeam") IsNot Nothing Then
                        UpdateContainerSecurityTeamVisibility()
                    End If

            End Select
        End Sub


        Protected Overrides Sub OnLayoutComplete()
            MyBase.OnLayoutComplete()

            ' The container exists only once layout is done, so the initial visibility is applied
            ' here and later updated on team changes.
            UpdateContainerSecurityTeamVisibility()
        End Sub

        Private Sub UpdateContainerSecurityTeamVisibility()
            If Host IsNot Nothing AndAlso Host.Container("ContainerSecurityTeam") IsNot Nothing Then
                ' The team section is shown only while a team is set.
                Host.Container("ContainerSecurityTeam").Visible = Not Properties("Runtime_AssignedTo_Team_ID").IsEmpty
            End If
        End Sub

        ''' <summary>
        ''' Writes a display text for each row into targetcol, which is added as a string column if
        ''' missing. Business objects with cached properties and no cache filter take their text
        ''' from the cache row by row. All other rows are grouped by business object ID into
        ''' comma-separated ID lists, and one SELECT per business object builds the text from
        ''' CacheDefaultFormatMedium.
        ''' </summary>
        Private Sub FullTranslate(ByVal table As OblaTec.BW2Browser.Tools.Table, ByVal idcol As String, ByVal boidcol As String, ByVal targetcol As String)
            Dim col As Integer
            If Not table.Columns.Exists(targetcol) Then
                col = table.Columns.Add(targetcol, DataTypeEnum.tString).Index
            Else
                col = table.Columns.Column(targetcol).Index
            End If
            Dim bos As Hashtable = New Hashtable
            Dim rows As Hashtable = New Hashtable
            For i As Integer = 0 To table.RowCount - 1
                Dim caption As String = ""
                Dim id As Long = CLng(table.GetValue(i, idcol))
                Dim boid As Long = CLng(table.GetValue(i, boidcol))
                ' Rows whose business object ID is unknown keep an empty target cell.
                If Portal.ConfigurationInfo.BusinessObjectInfos.Exists(boid) Then
                    Dim pi As BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(boid)
                    If Not pi.CachedProperties = "" AndAlso pi.CacheFilter = "" Then
                        caption = Portal.Cache.GetItemTextMedium(id)
                        table.SetValue(i, col, caption)
                    Else
                        Dim sb As System.Text.StringBuilder
                        If bos.ContainsKey(boid) Then
                            sb = CType(bos(boid), System.Text.StringBuilder)
                        Else
                            sb = New System.Text.StringBuilder
                            bos(boid) = sb
                        End If
                        If sb.Length > 0 Then
                            sb.Append(",")
                        End If
                        sb.Append(id)
                        ' rows maps each queried ID back to its row index, so the query results
                        ' can be written to the right row.
                        rows(id) = i
                    End If
                End If
            Next

            ' Only business objects that could not be served from the cache need queries.
            If bos.Count > 0 Then
                Dim statements(bos.Count - 1) As String
                Dim stmtcount As Integer = 0
                Dim de As IDictionaryEnumerator = bos.GetEnumerator()
                While de.MoveNext()
                    Dim de2 As DictionaryEntry = CType(de.Current(), DictionaryEntry)
                    Dim pi As BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(CType(de2.Key, Long))
                    Dim ids As String = CType(de2.Value, System.Text.StringBuilder).ToString

                    ' The format mixes literal text with [{column}] placeholders; the steps below
                    ' turn it into a SQL string expression.
                    Dim translation As String = pi.CacheDefaultFormatMedium
                    ' Literal quotes are doubled so that the text stays valid inside the SQL
                    ' string literal built below.
                    translation = Replace(translation, "'", "''")
                    If translation.IndexOf("[{currentlanguage}]", System.StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                        ' Each [{prefix[{currentlanguage}]suffix}] placeholder names a
                        ' language-specific column. With language "02",
                        ' "[{Name_[{currentlanguage}]}]" becomes CONVERT(nvarchar(200),Name_02),
                        ' wrapped in a CASE that falls back to Name_01 when that column is empty
                        ' or null.
                        For Each m As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(translation, "\[{(\S*?)\[{currentlanguage}](\S*)}]", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                            Dim repl As String = "CONVERT(nvarchar(200)," & m.Groups(1).Value & Portal.User.CurrentLanguage & m.Groups(2).Value & ")"
                            Dim replDefault As String = "CONVERT(nvarchar(200)," & m.Groups(1).Value & "01" & m.Groups(2).Value & ")"

                            If Portal.User.CurrentLanguage <> "01" Then
                                repl = " CASE WHEN COALESCE(" & repl & ",'')='' THEN " & replDefault & " ELSE " & repl & " END "
                            End If

                            ' The whole match is replaced by '+expr+', which becomes a
                            ' concatenation once the outer quotes are added in the step below.
                            translation = Replace(translation, m.Captures(0).Value, "'+" & repl & "+'", , , CompareMethod.Text)
                        Next
                    End If
                    ' Adjacent placeholders are joined directly. "[{First}][{Last}]" ends up as
                    ' CONVERT(nvarchar(200),First)+CONVERT(nvarchar(200),Last) after the next
                    ' steps strip the empty ''+ and +'' ends.
                    translation = Replace(translation, "}][{", ")+CONVERT(nvarchar(200),")
                    ' For example, "[{Name}] ([{Code}])" becomes ''+CONVERT(nvarchar(200),Name)+'
                    ' ('+CONVERT(nvarchar(200),Code)+')', and the leading ''+ is then removed.
                    translation = "'" & Replace(Replace(translation, "[{", "'+CONVERT(nvarchar(200),"), "}]", ")+'") & "'"
                    If translation.StartsWith("''+") Then
                        translation = translation.Substring(3)
                    End If
                    If translation.EndsWith("+''") Then
                        translation = translation.Substring(0, translation.Length - 3)
                    End If

                    Dim select_statement As String = ", " & translation & " AS DisplayName FROM "
                    ' Multi-table objects are joined by equating the first table's ID column with
                    ' each further table's ID column. With tables "A;B" and ID columns idA and
                    ' idB, the statement is "SELECT idA, expr AS DisplayName FROM A,B WHERE
                    ' idA=idB AND idA IN (1,2)".
                    Dim tables() As String = Split(pi.Tables, ";")
                    Dim where_statement As String = ""
                    Dim last_id_table As String = ""
                    For j As Integer = 0 To tables.GetUpperBound(0)
                        If j > 0 Then
                            select_statement &= ","
                            where_statement &= last_id_table & "=" & Portal.ConfigurationInfo.GetTableInfo(tables(j)).IDColumn & " AND "
                        Else
                            last_id_table = Portal.ConfigurationInfo.GetTableInfo(tables(j)).IDColumn
                            select_statement = last_id_table & select_statement
                        End If
                        select_statement &= tables(j)
                    Next

                    statements(stmtcount) = "SELECT " & select_statement & " WHERE " & where_statement & last_id_table & " IN (" & ids & ")"
                    stmtcount += 1
                End While
                ' Each result is read with the ID in column 0 and the display name in column 1,
                ' and each name is written to the row found through rows.
                Dim tl() As OblaTec.BW2Browser.Tools.Table = GetTables(statements)
                For t As Integer = 0 To tl.GetUpperBound(0)
                    For i As Integer = 0 To tl(t).RowCount - 1
                        Dim id As Long = CLng(tl(t).GetValue(i, 0))
                        table.SetValue(CInt(rows(id)), col, tl(t).GetValue(i, 1))
                    Next
                Next
            End If
        End Sub


        ''' <summary>
        ''' Posts an update server event for the new document in its own committed script. Failures
        ''' are only logged, so they never undo the document that was already created.
        ''' </summary>
        Private Sub RaiseRefreshCount(ByVal Document As DocumentBase)
            Dim scr As OblaTec.BW2Browser.Database.DBScript = Nothing
            Try
                scr = Portal.CreateDBScript()
                scr.AddBeginTransaction()
                scr.AddCommitAllTransactionsOnExecute()
                Document.Portal.PostServerEvent(scr, ServerEventEnum.UpdateEvent, Document.ID, Document.BusinessObject.ID, Portal.User.ID, Long.MaxValue, "", "")
                scr.Execute()
            Catch ex As Exception
                Portal.Trace.Log(ex.Message, Me)
            Finally
                scr.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Maps a DocumentType column to its Runtime_ property, or returns Nothing.
        ''' "DocumentType_Subject" maps to "Runtime_Subject", and "DocumentType_DefaultName" to
        ''' "Runtime_Name". With OnlyInputs, only names ending in "_input" count, and "_Input" is
        ''' stripped, so "DocumentType_Subject_Input" also yields "Runtime_Subject".
        ''' </summary>
        Private Function GetRuntimeProperty(ByVal PropName As String, ByVal OnlyInputs As Boolean) As OblaTec.BW2Browser.BusinessObjects.BusinessProperty
            If OnlyInputs = False OrElse PropName.EndsWith("_input", StringComparison.InvariantCultureIgnoreCase) Then
                Dim runtime_key As String = PropName
                If OnlyInputs Then runtime_key = Replace(runtime_key, "_Input", "", , , CompareMethod.Text)
                ' Only the first occurrence of the prefix is replaced, and case is ignored.
                runtime_key = Replace(runtime_key, "DocumentType_", "Runtime_", , 1, CompareMethod.Text)
                If runtime_key = "Runtime_DefaultName" Then runtime_key = "Runtime_Name"
                If Properties.Exists(runtime_key) Then
                    Return Properties(runtime_key)
                End If
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' The read-only attribute is cleared first because File.Delete refuses read-only files;
        ''' any failure is ignored, so a file that cannot be deleted stays on disk.
        ''' </summary>
        Private Sub DeleteLocalFile(ByVal FileName As String)
            Try
                If System.IO.File.Exists(FileName) Then
                    Dim attributes As System.IO.FileAttributes = System.IO.File.GetAttributes(FileName)
                    System.IO.File.SetAttributes(FileName, attributes And Not System.IO.FileAttributes.ReadOnly)
                    System.IO.File.Delete(FileName)
                End If
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Each path yields its own attachment, which gets the wizard's links, the uploaded file
        ''' and a save into dbs before it is shown. A fresh link set per file gives every attachment
        ''' all the links, and m_NewDocID ends with the last file's ID.
        ''' </summary>
        Private Sub CreateAttachmentFromLocalFile(selectedFilePaths As String(), dbs As DBScript)
            For Each selectedFilePath In selectedFilePaths
                Dim fi As FileInfo = New FileInfo(selectedFilePath)
                Dim di As DocumentBase = CreateDocumentItem(fi.Name.Substring(0, fi.Name.Length - fi.Extension.Length), fi.Extension.ToLower(System.Globalization.CultureInfo.InvariantCulture))

                CreateDocumentLinks(dbs, di.UniqueId, New HashSet(Of Long)())

                ProgressBarText = GetCaptionByKey("UploadDocument")
                ProgressBarPercent = 80

                SetDocument(dbs, di, selectedFilePath)

                di.Save(dbs)
                di.Show()
                m_NewDocID = di.ID
            Next
        End Sub

        Private Sub FillCreateDocumentParametersByTemplate(parameters As CreateDocumentParameters)
            ' Relies on m_dt holding a row; a type without a template ID aborts creation with
            ' "TemplateNotFound".
            Dim templateId As Long = m_dt.GetValueAsInt64(0, "DocumentType_Template_Document_ID")
            If templateId = 0 Then
                Throw New ArgumentException("TemplateNotFound")
            End If

            Dim templateDoc As DocumentBase = Nothing
            ' Failures while reading the serial letter settings are only logged, so creation goes
            ' on without them.
            Try
                templateDoc = Portal.OpenTypedItem(Of DocumentBase)(templateId, Objects.Document.Id, BusinessItem.OpenStyle.OpenReadOnly)
                parameters.SerialLetterConfig = templateDoc.Properties("Document_WordAutomationConfigurationXML").ValueAsString
                parameters.SerialLetterStatusId = templateDoc.Properties("Document_SerialLetter_Status_Dimension_ID").ValueAsInt64
                If m_dt.GetValueAsBoolean(0, "DocumentType_SerialLetter_AutoDetach") AndAlso
                                    parameters.SerialLetterStatusId = Nortavex.Business.Constants.DocumentManagement.Dimensions.ManualSerialLetterStatus.Id Then
                    parameters.SerialLetterStatusId = Nortavex.Business.Constants.DocumentManagement.Dimensions.ManualSerialLetterStatus.Id
                End If
            Catch ex As Exception
                Portal.Trace.Log(ex)
            End Try

            ' Placeholders in the wizard's subject are resolved against the template's automation
            ' configuration; on failure the subject given by the caller stays in place.
            Try
                Dim di As DocumentInfo = New DocumentInfo() With {
                    .Edit = False, .BItem = templateDoc
                }
                BusinessSuiteBase.FillDocumentInfos(di, templateDoc.Properties("Document_WordAutomationConfigurationXML").ValueAsString, 0)
                parameters.Subject = templateDoc.ReplacePlaceHolders(di, Properties("Runtime_Subject").ValueAsString)
            Catch ex As Exception
                Portal.Trace.Log(ex)
            End Try

            ' There is no Catch, so a failure to copy the template file aborts creation, while
            ' Finally still closes the template item.
            Try
                Dim sourceDoc As String = templateDoc.GetDocumentCopy()
                parameters.SourceFileFullPath = DocumentBase.CreateFile(templateDoc, templateDoc.GetLocalCopyPath(), sourceDoc, Nothing, Nothing, Me)
                ' When Runtime_Type holds the extension with its dot, as the upload path stores
                ' it, "Offer" and ".docx" give "Offer.docx".
                parameters.SourceFileDisplayName = Properties("Runtime_Name").ValueAsString & Properties("Runtime_Type").ValueAsString
            Finally
                CloseItemIfOpen(templateDoc)
            End Try
        End Sub

        ''' <summary>
        ''' Gathers the seven link properties and drops empty ones; duplicate IDs are kept, and
        ''' CreateDocumentFromTemplate removes them with Union.
        ''' </summary>
        Private Function GetRelatedIds() As IEnumerable(Of Long)
            Dim relatedProperties = New List(Of BusinessProperty)()
            relatedProperties.Add(Properties("Runtime_Project_ID"))
            relatedProperties.Add(Properties("Runtime_ProjectTask_ID"))
            relatedProperties.Add(Properties("Runtime_Personnel_ID"))
            relatedProperties.Add(Properties("Runtime_Account_ID"))
            relatedProperties.Add(Properties("Runtime_AccountContact_ID"))
            relatedProperties.Add(Properties("Runtime_PersonnelContact_ID"))
            relatedProperties.Add(Properties("Runtime_CompanySite_ID"))

            Return relatedProperties.Where(Function(x) Not x.IsEmpty).Select(Function(x) x.ValueAsInt64).ToList()
        End Function

        Private Function GetSecurityItems(templateSecurityTable As OblaTec.BW2Browser.Tools.Table) As List(Of ItemSecuritySetting)
            Dim securityItems = New List(Of ItemSecuritySetting)()

            ' A Nothing table adds no template rows, which the local-file path relies on.
            If templateSecurityTable IsNot Nothing Then
                For rowIndex As Integer = 0 To templateSecurityTable.RowCount - 1

                    'Eigener Datensatz wird im Verlauf des Workflows immer gesetzt. Sobald Daten hier mitgegeben werden,
                    'wird es vor dem Canstart zur DB-Exception.
                    If Not templateSecurityTable.GetValueAsInt64(rowIndex, "ItemSecuritySetting_Item_ID") = Portal.User.ID Then
                        securityItems.Add(New ItemSecuritySetting() With {
                            .ItemId = templateSecurityTable.GetValueAsInt64(rowIndex, "ItemSecuritySetting_Item_ID"),
                            .ItemBOID = templateSecurityTable.GetValueAsInt64(rowIndex, "ItemSecuritySetting_Item_BOID"),
                            .TypeId = templateSecurityTable.GetValueAsInt64(rowIndex, "ItemSecuritySetting_Type_Dimension_ID"),
                            .CanDelete = templateSecurityTable.GetValueAsBoolean(rowIndex, "ItemSecuritySetting_CanDelete"),
                            .CanWrite = templateSecurityTable.GetValueAsBoolean(rowIndex, "ItemSecuritySetting_CanWrite")
                        })
                    End If
                Next
            End If

            ' When the private dimension equals the item found by this GUID, the current user is
            ' added with write and delete rights.
            If CLng(Properties("Runtime_Private_Dimension_ID").Value) = Portal.GetItemIDbyGUID("ce90a02a-ef4c-44e7-9876-62a9880d3f3a") Then
                securityItems.Add(New ItemSecuritySetting() With {
                    .ItemId = Portal.User.ID,
                    .ItemBOID = Portal.User.BOID,
                    .TypeId = Nortavex.Business.Constants.DocumentManagement.Dimensions.DocumentPersonnelSecuritySetting.Id,
                    .CanDelete = True,
                    .CanWrite = True
                })
            End If

            Return securityItems
        End Function

        Private Function CreateDocumentItem(fileName As String, fileExtension As String) As DocumentBase
            ' The attachment's parent comes from Runtime_Item_ID, which can be 0 when only
            ' Runtime_CreateAsAttachment asked for an attachment.
            Dim di As DocumentBase = CType(Application.FileManager.AttachmentManager.CreateAttachmentItem(
                        New AttachmentParent(New Nortavex.ObjectModel.ItemUniqueId(Properties("Runtime_Item_ID").ValueAsInt64)), False, Nothing), DocumentBase)

            di.Properties("Document_IsAttachment").Value = Properties("Runtime_CreateAsAttachment").Value
            di.Properties("Document_Personnel_ID").Value = Properties("Runtime_AssignedTo_Personnel_ID").Value
            di.Properties("Document_Subject").Value = Properties("Runtime_Subject").Value

            di.Properties("Document_Name").Value = fileName
            di.Properties("Document_Type").Value = fileExtension
            di.Properties("Document_Private_Dimension_ID").Value = Properties("Runtime_Private_Dimension_ID").Value
            di.Properties("Document_Language_Dimension_ID").Value = Properties("Runtime_Language_Dimension_ID").Value

            Return di
        End Function

        ''' <summary>
        ''' Links the document to every non-zero link property not already in addedLinkIds. The set
        ''' is updated in place, so a caller that passes the template's links avoids double links.
        ''' ResolveID refers to the new document by its unique ID.
        ''' </summary>
        Private Sub CreateDocumentLinks(dbs As DBScript, documentId As Nortavex.ObjectModel.ItemUniqueId, addedLinkIds As HashSet(Of Long))
            For Each linkPropertyName In {
                "Runtime_Project_ID", "Runtime_ProjectTask_ID", "Runtime_Personnel_ID",
                "Runtime_Account_ID", "Runtime_AccountContact_ID", "Runtime_PersonnelContact_ID", "Runtime_CompanySite_ID"
            }
                If Properties.Exists(linkPropertyName) Then
                    Dim itemId = Properties(linkPropertyName).ValueAsInt64
                    If itemId <> 0 AndAlso Not addedLinkIds.Contains(itemId) Then
                        addedLinkIds.Add(itemId)
                        documentService.CreateLink(dbs, itemId, New ResolveID(documentId))
                    End If
                End If
            Next

            ' With custom security, the current user is given a personnel security row with full
            ' rights, saved into the same script as the links.
            If CLng(Properties("Runtime_Private_Dimension_ID").Value) = Nortavex.Business.Constants.DocumentManagement.Dimensions.DocumentSecurityCustom.Id Then
                Dim newSeti As BusinessItem = CreateItem(Objects.DocumentSecurityRelation.Guid, False)
                newSeti.Properties("ItemSecuritySetting_Related_Item_ID").Value = New ResolveID(documentId)
                newSeti.Properties("ItemSecuritySetting_Item_BOID").Value = Portal.User.BOID
                newSeti.Properties("ItemSecuritySetting_Item_ID").Value = Portal.User.ID
                newSeti.Properties("ItemSecuritySetting_Type_Dimension_ID").Value = Nortavex.Business.Constants.DocumentManagement.Dimensions.DocumentPersonnelSecuritySetting.Id
                newSeti.Properties("ItemSecuritySetting_CanWrite").Value = True
                newSeti.Properties("ItemSecuritySetting_CanDelete").Value = True

                newSeti.SaveAndCloseToDBScript(dbs, False)
            End If
        End Sub

        Private Sub SetDocument(dbs As DBScript, di As DocumentBase, newFileName As String)
            ' The local file is deleted only after SetDocument succeeds. A cancelled upload
            ' propagates and leaves the file in place.
            If Not newFileName = "" Then
                Try
                    di.SetDocument(newFileName)
                Catch cx As BW2CancelledException
                    Throw cx
                End Try

                If Properties("Runtime_DeleteLocalFiles").Value Then
                    DeleteLocalFile(newFileName)
                End If
            Else
                ' The ArgumentException is not a BW2DataException, so CreateDocument lets it
                ' through to the MsgBox in OnMenuItemClick.
                MsgBox("Bitte eine Datei auswählen.")
                Throw New ArgumentException("Selected file path is empty")
            End If
        End Sub

        Private Sub CreateDocumentLinksFromTemplate(dbs As DBScript, documentId As Nortavex.ObjectModel.ItemUniqueId, temlateLinksTable As OblaTec.BW2Browser.Tools.Table, templateSecurityTable As OblaTec.BW2Browser.Tools.Table)
            ' The template's links are added first and recorded in addedLinks, so that
            ' CreateDocumentLinks skips any wizard link that repeats one of them.
            Dim addedLinks = New HashSet(Of Long)()

            If temlateLinksTable IsNot Nothing Then
                For rowIndex As Integer = 0 To temlateLinksTable.RowCount - 1
                    Dim tempLinkId = temlateLinksTable.GetValueAsInt64(rowIndex, "DocumentLink_Item_ID")
                    If Not addedLinks.Contains(tempLinkId) Then
                        addedLinks.Add(tempLinkId)
                        documentService.CreateLink(dbs, tempLinkId, New ResolveID(documentId))
                    End If
                Next
            End If

            CreateDocumentLinks(dbs, documentId, addedLinks)

            If templateSecurityTable IsNot Nothing Then
                For rowIndex As Integer = 0 To templateSecurityTable.RowCount - 1

                    'Eigener Datensatz wird im Verlauf des Workflows immer gesetzt. Sobald Daten hier mitgegeben werden,
                    'wird es vor dem Canstart zur DB-Exception.
                    If Not templateSecurityTable.GetValueAsInt64(rowIndex, "ItemSecuritySetting_Item_ID") = Portal.User.ID Then
                        ' Each template security row except the current user's is copied into a
                        ' new security item tied to the document, saved into dbs.
                        Dim newis = CreateItem("7a5fe7cd-cbcc-4f81-b83a-47ecc2c21abc", True)
                        newis.Properties("ItemSecuritySetting_Related_Item_ID").Value = New ResolveID(documentId)
                        newis.Properties("ItemSecuritySetting_Item_BOID").Value = templateSecurityTable.GetValue(rowIndex, "ItemSecuritySetting_Item_BOID")
                        newis.Properties("ItemSecuritySetting_Item_ID").Value = templateSecurityTable.GetValue(rowIndex, "ItemSecuritySetting_Item_ID")
                        newis.Properties("ItemSecuritySetting_Type_Dimension_ID").Value = templateSecurityTable.GetValue(rowIndex, "ItemSecuritySetting_Type_Dimension_ID")
                        newis.Properties("ItemSecuritySetting_CanWrite").Value = templateSecurityTable.GetValue(rowIndex, "ItemSecuritySetting_CanWrite")
                        newis.Properties("ItemSecuritySetting_CanDelete").Value = templateSecurityTable.GetValue(rowIndex, "ItemSecuritySetting_CanDelete")
                        newis.SaveAndCloseToDBScript(dbs, False)
                    End If
                Next
            End If
        End Sub

        Private Function ChosenCreateDocumentByUploading() As Boolean
            ' Uploading takes priority in CreateDocument whenever any path is stored.
            Return Not String.IsNullOrEmpty(Properties("Runtime_UploadFile").ValueAsString)
        End Function

        Private Function ChosenCreateDocumentByTemplate() As Boolean
            ' True whenever a type row was loaded.
            Return m_dt IsNot Nothing AndAlso m_dt.RowCount > 0
        End Function


        Private Sub RefreshByDocumentType()
            Dim docTypeId As Long = CLng(Properties("Runtime_DocumentType_ID").Value)

            If docTypeId = 0 Then
                m_dt = Nothing
            Else
                ' The left join still yields the type row when its template document is missing,
                ' with the two document columns null.
                m_dt = GetTable("SELECT terpDocumentTypes.*, Document_Versions_AutoSave, Document_Language_Dimension_ID FROM terpDocumentTypes LEFT OUTER JOIN terpDocuments ON Document_ID=DocumentType_Template_Document_ID WHERE DocumentType_ID=" & docTypeId)
            End If

            ' With no row, whether the type was cleared or not found, every ID property becomes
            ' optional, including the private dimension. The additional item is cleared unless it
            ' was pinned.
            If m_dt Is Nothing OrElse m_dt.RowCount <> 1 Then
                For Each np As BusinessProperty In Properties.GetProperties
                    If np.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tID Then
                        np.RequiresValue = False
                    End If
                Next
                If Not m_KeepAdditionalItem Then
                    SetAdditionalItem("")
                End If
                Return
            Else
                ' Despite its name, template_box_guid holds the type's business object ID, which
                ' is turned into a GUID for SetAdditionalItem.
                Dim template_box_guid As Long = CLng(m_dt.GetValue(0, "DocumentType_BusinessObject_ID"))

                ' A file whose extension differs from the type's extension is dropped. If an
                ' upload gave ".pdf" and the type expects ".docx", the upload is cleared before
                ' the column copy overwrites Runtime_Type.
                If Not CStr(m_dt.GetValue(0, "DocumentType_Type")) = CStr(Properties("Runtime_Type").Value) AndAlso Not Properties("Runtime_Type").IsEmpty Then
                    Properties("Runtime_UploadFile").Value = Nothing
                End If

                For i As Integer = 0 To m_dt.Columns.Count - 1
                    Dim column_name As String = m_dt.Columns.Column(i).Name
                    Dim np As BusinessProperty = GetRuntimeProperty(column_name, False)
                    If Not np Is Nothing Then
                        ' A required property is not overwritten with an empty column value. With
                        ' an empty DocumentType_DefaultName, the current Runtime_Name stays.
                        If Not np.IsEmpty(m_dt.GetValue(0, i)) OrElse Not np.RequiresValue Then
                            np.Value = m_dt.GetValue(0, i)
                        End If
                    End If

                    ' A true "_Input" flag makes the matching property required and saveable; a
                    ' false flag leaves the earlier state, because only the no-row branch resets
                    ' RequiresValue.
                    np = GetRuntimeProperty(column_name, True)
                    If Not np Is Nothing Then
                        If m_dt.GetValueAsBoolean(0, i) Then
                            np.RequiresValue = True
                            np.MustNotSave = False
                        End If
                    End If
                Next
                If Not m_KeepAdditionalItem Then
                    SetAdditionalItem(Portal.GetItemGUIDbyID(template_box_guid))
                End If

                ' The upload button is touched only while the form is shown.
                If Visible Then
                    Host.Control("ButtonUpload").Enabled = Not CBool(m_dt.GetValue(0, "DocumentType_DontUpload"))
                End If

                ' Types that forbid uploading also discard any file already chosen.
                If CBool(m_dt.GetValue(0, "DocumentType_DontUpload")) Then
                    Properties("Runtime_UploadFile").Value = Nothing
                End If

                Try
                    ' If the registry entry is true and the private dimension is the one found by
                    ' this GUID, it is switched to the other dimension GUID and a message explains
                    ' why. Any failure is only logged.
                    If CBool(Portal.RegistryEntry("526a8961-a6bf-4e3c-9995-62e7bf07e92d")) _
                        AndAlso CLng(Properties("Runtime_Private_Dimension_ID").Value) = Portal.GetItemIDbyGUID("48302ece-4264-4684-8d90-49e6558b5be6") Then
                        Properties("Runtime_Private_Dimension_ID").ManagedValue = "02a9ff71-9dc4-429b-a899-a9bb69e2b77e"
                        Host.AddHistoryEntry("Runtime_Private_Dimension_ID", GetCaptionByKey("PublicSecurityNotAllowedInformation"), "msgbox1")
                    End If
                Catch ex As Exception
                    Portal.Trace.Log(ex, Me)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' An empty GUID clears the item and lifts the type filter. Otherwise the item browses that
        ''' business object, and the type browse is limited to types without a business object or
        ''' with this one; for object ID 42 the rule reads "(DocumentType_BusinessObject_ID IS NULL
        ''' OR DocumentType_BusinessObject_ID=42)".
        ''' </summary>
        Private Sub SetAdditionalItem(ByVal BOGUID As String)
            If BOGUID = "" Then
                With Properties("Runtime_Item_ID")
                    .Value = Nothing
                    .BrowseGUID = ""
                    If Not m_KeepAdditionalItem Then
                        .RequiresValue = False
                    End If
                End With
                Properties("Runtime_DocumentType_ID").UserValidationRuleSQL = ""
            Else
                With Properties("Runtime_Item_ID")
                    .BrowseGUID = BOGUID
                    If Not m_KeepAdditionalItem Then
                        .RequiresValue = True
                    End If
                End With
                Properties("Runtime_DocumentType_ID").UserValidationRuleSQL = "(DocumentType_BusinessObject_ID IS NULL OR DocumentType_BusinessObject_ID=" & Portal.GetItemIDbyGUID(BOGUID) & ")"
            End If
        End Sub

        ''' <summary>
        ''' Shows the additional item control only while it has a browse target, and captions it
        ''' with the cached medium text of that business object; nothing is done while the form is
        ''' hidden.
        ''' </summary>
        Private Sub CheckAdditionalItemVisibility()
            If Visible Then
                Dim poiid As BusinessProperty = Properties("Runtime_Item_ID")
                Dim ctrl As OblaTec.BW2Browser.Controls.InputControl = CType(poiid.FindControl(), OblaTec.BW2Browser.Controls.InputControl)
                ctrl.Visible = Not poiid.BrowseGUID = ""
                If Not poiid.BrowseGUID = "" Then
                    ctrl.CurrentCaption = Portal.Cache.GetItemTextMedium(Portal.GetItemIDbyGUID(poiid.BrowseGUID))
                End If
            End If
        End Sub

        Protected Overloads Overrides Async Sub OnMenuItemClick(Key As String, button As System.Windows.Forms.MouseButtons)
            MyBase.OnMenuItemClick(Key, button)
            If Key = "MySaveAndClose" Then
                Try
                    ' Incomplete input raises a BW2DataException, which is shown and stops the
                    ' save.
                    CheckDataComplete()
                Catch cx As OblaTec.BW2Browser.BusinessObjects.BW2DataException
                    OnDataException(cx, False)
                    Return
                End Try

                Try
                    ' The wizard closes only when CreateDocument reports success. Other errors,
                    ' such as "CreateDocumentStrategyError" or the empty-path exception from
                    ' SetDocument, appear in a message box and the wizard stays open.
                    If Await CreateDocument() Then Me.Close()
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
            End If
        End Sub

        Private Async Function CreateDocument() As Task(Of Boolean)
            Dim app = Me.Application
            Try
                ' The hourglass and no-hourglass counters changed here are restored in reverse
                ' order in Finally, whatever the outcome.
                app.NoHourglassDec()
                app.Hourglass()
                ProgressBarVisible = True

                ' All four paths run inside this script's Using block, but only the two attachment
                ' paths write to it; the service-based paths create their documents on their own.
                Using dbs = Portal.CreateTransactionalDBScript()
                    If ChosenCreateDocumentByUploading() Then
                        ' Concatenating with "" turns a Nothing value into "" before splitting.
                        Dim selectedFilePaths = ("" & Properties("Runtime_UploadFile").Value).Split(";"c)
                        ' A standalone document is created only when there is no parent item and
                        ' no attachment flag; otherwise the files become attachments.
                        If Properties("Runtime_Item_ID").ValueAsInt64 = 0 AndAlso Not Properties("Runtime_CreateAsAttachment").ValueAsBoolean Then
                            Await Me.CreateDocumentFromLocalFile(selectedFilePaths)
                        Else
                            CreateAttachmentFromLocalFile(selectedFilePaths, dbs)
                        End If
                    ElseIf ChosenCreateDocumentByTemplate() Then
                        If Properties("Runtime_Item_ID").ValueAsInt64 = 0 AndAlso Not Properties("Runtime_CreateAsAttachment").ValueAsBoolean Then
                            Await CreateDocumentFromTemplate()
                        Else
                            Await CreateAttachmentFromTemplate(dbs)
                        End If
                    Else
                        Throw New InvalidOperationException("CreateDocumentStrategyError")
                    End If
                End Using
                Return True

            Catch cx As OblaTec.BW2Browser.BusinessObjects.BW2DataException When Me.Application.Interactive
                OnDataException(cx, False)
            Finally
                ProgressBarVisible = False
                app.EndHourglass()
                app.NoHourglassInc()
            End Try

            Return False
        End Function

        ''' <summary>
        ''' One parameter object is shared by all files, and only the file fields change per file,
        ''' so every document gets the same subject, owner, language and security. Documents are
        ''' created one after another and opened only after the loop.
        ''' </summary>
        Private Async Function CreateDocumentFromLocalFile(selectedFilePaths As String()) As Task
            Dim parameters = New CreateDocumentParameters()

            With parameters
                .Subject = Properties("Runtime_Subject").ValueAsString
                .LanguageDimensionId = Properties("Runtime_Language_Dimension_ID").ValueAsInt64
                .OwnerId = Properties("Runtime_AssignedTo_Personnel_ID").ValueAsInt64

                ' No template rows exist here, so the list holds at most the current user's row.
                Dim securityItems = GetSecurityItems(Nothing)
                If Not Properties("Runtime_AssignedTo_Team_ID").IsEmpty Then
                    securityItems.Add(New ItemSecuritySetting() With {
                        .ItemId = Properties("Runtime_AssignedTo_Team_ID").ValueAsInt64,
                        .ItemBOID = Organization.Objects.Team.Id,
                        .TypeId = Nortavex.Business.Constants.DocumentManagement.Dimensions.DocumentTeamSecuritySetting.Id,
                        .CanDelete = True,
                        .CanWrite = True})
                End If
                .DocumentSecuritySettings.SetSecurity(Properties("Runtime_Private_Dimension_ID").ValueAsInt64, securityItems)
            End With

            Dim newDocs As List(Of Nortavex.ObjectModel.ItemUniqueId) = New List(Of Nortavex.ObjectModel.ItemUniqueId)()

            For Each selectedFilePath In selectedFilePaths
                Dim fi As FileInfo = New FileInfo(selectedFilePath)
                parameters.SourceFileFullPath = fi.FullName
                parameters.SourceFileDisplayName = fi.Name
                parameters.Name = fi.Name.Substring(0, fi.Name.Length - fi.Extension.Length)
                ' The extension is kept as the file gives it, with its dot and without the
                ' lower-casing used in OnPropertyChanged.
                parameters.Type = fi.Extension
                Dim newDocId As Nortavex.ObjectModel.ItemUniqueId = Await documentService.CreateDocumentAsync(parameters, GetRelatedIds().ToList())

                newDocs.Add(newDocId)
            Next

            For Each itemUniqueId In newDocs
                Portal.OpenItem(itemUniqueId).Show()
            Next
        End Function

        ''' <summary>
        ''' Builds an attachment from the template: the item is created, links and security rows go
        ''' into dbs, then the serial letter settings and subject are copied from the template
        ''' before the template copy is uploaded and the document is locked, saved and opened for
        ''' editing.
        ''' </summary>
        Private Async Function CreateAttachmentFromTemplate(dbs As DBScript) As Task
            Dim di = CreateDocumentItem(Me.Properties("Runtime_Name").ValueAsString, Me.Properties("Runtime_Type").ValueAsString)
            di.Properties("Document_DocumentType_ID").Value = Me.m_dt.GetValue(0, "DocumentType_ID")
            di.Properties("Document_Version").Value = "0.0.0.0"
            di.Properties("Document_Language_Dimension_ID").Value = Me.m_dt.GetValue(0, "Document_Language_Dimension_ID")
            di.Properties("Document_Versions_AutoSave").Value = Me.m_dt.GetValue(0, "Document_Versions_AutoSave")

            If Properties("Runtime_CreateAsAttachment").ValueAsBoolean Then
                di.Properties("Document_IsAttachment").Value = True
            End If

            Dim typeId = Properties("Runtime_DocumentType_ID").ValueAsInt64
            ' The first query gives the security rows and the second the links, which is why dt(1)
            ' and dt(0) are passed to CreateDocumentLinksFromTemplate in that order.
            Dim dt = GetTables("SELECT * FROM terpItemsSecuritySettings WHERE ItemSecuritySetting_Related_Item_ID=" & typeId,
                               "SELECT * FROM terpDocumentsLinks WHERE DocumentLink_Document_ID=" & typeId)
            Me.CreateDocumentLinksFromTemplate(dbs, di.UniqueId, dt(1), dt(0))

            Dim parameters = New CreateDocumentParameters()
            parameters.OwnerId = Portal.User.ID

            FillCreateDocumentParametersByTemplate(parameters)
            ' m_IgnorePropertyChange is set around these assignments to suppress the item's
            ' reaction to its own property changes, and is cleared again afterwards.
            di.m_IgnorePropertyChange = True
            di.Properties("Document_WordAutomationConfigurationXML").Value = parameters.SerialLetterConfig
            di.Properties("Document_SerialLetter_Data").Value = Nothing
            di.Properties("Document_SerialLetter_Status_Dimension_ID").Value = parameters.SerialLetterStatusId
            di.Properties("Document_Subject").Value = parameters.Subject
            di.m_IgnorePropertyChange = False
            Try
                ProgressBarText = GetCaptionByKey("UploadDocument")
                ProgressBarPercent = 80

                ' The upload uses the local copy that FillCreateDocumentParametersByTemplate made.
                di.SetDocument(parameters.SourceFileFullPath)
            Catch cx As OblaTec.BW2Browser.BusinessObjects.BW2CancelledException
                Throw cx
            End Try

            Await EditAndSaveDocumentFromTemplate(dbs, di, parameters.SourceFileFullPath)
        End Function

        Private Async Function CreateDocumentFromTemplate() As Task
            ' Both queries filter on the document type ID.
            Dim typeId = Properties("Runtime_DocumentType_ID").ValueAsInt64

            Dim dt = GetTables("SELECT * FROM terpItemsSecuritySettings WHERE ItemSecuritySetting_Related_Item_ID=" & typeId,
                               "SELECT DocumentLink_Item_ID FROM terpDocumentsLinks WHERE DocumentLink_Document_ID=" & typeId)

            Dim links = DataTableProviderHelper.GetTableRows(dt(1)).Select(Function(c) c.AsInt64("DocumentLink_Item_ID")).ToList()

            ' The language and autosave values come from the template document joined into m_dt.
            ' The subject given here is replaced by the placeholder-resolved subject when
            ' FillCreateDocumentParametersByTemplate succeeds in resolving it.
            Dim parameters = New CreateDocumentParameters() With {
                .Name = Properties("Runtime_Name").ValueAsString,
                .Type = Properties("Runtime_Type").ValueAsString,
                .LanguageDimensionId = m_dt.GetValueAsInt64(0, "Document_Language_Dimension_ID"),
                .VersionsAutoSave = m_dt.GetValueAsBoolean(0, "Document_Versions_AutoSave"),
                .Subject = Properties("Runtime_Subject").ValueAsString,
                .OwnerId = Properties("Runtime_AssignedTo_Personnel_ID").ValueAsInt64
            }
            parameters.DocumentSecuritySettings.SetSecurity(Properties("Runtime_Private_Dimension_ID").ValueAsInt64, GetSecurityItems(dt(0)))

            FillCreateDocumentParametersByTemplate(parameters)

            ' Union merges the template's links with the wizard's related IDs and drops
            ' duplicates.
            Dim newDocId = Await documentService.CreateDocumentFromTemplateAsync(parameters, links.Union(GetRelatedIds()).ToList())

            Dim doc = Portal.OpenItem(newDocId)
            doc.Show()
            m_NewDocID = doc.ID
        End Function

        ''' <summary>
        ''' Copies the file into the document's checkout location unless it is already there, and
        ''' clears its read-only attribute. Copy errors, such as an existing target, are ignored.
        ''' The document is then locked to the current user and machine, saved into dbs and
        ''' announced through RaiseRefreshCount.
        ''' </summary>
        Private Async Function EditAndSaveDocumentFromTemplate(dbs As DBScript, document As DocumentBase, newFileName As String) As Task
            If newFileName <> document.GetLocalCheckoutFileName() Then
                Try
                    Directory.CreateDirectory(document.GetLocalCheckoutPath())
                    File.Copy(newFileName, document.GetLocalCheckoutFileName())
                    Dim fi As New FileInfo(document.GetLocalCheckoutFileName())
                    fi.Attributes = fi.Attributes And Not FileAttributes.ReadOnly
                Catch
                End Try
            End If
            document.Properties("Document_Lock_User_ID").Value = Portal.User.ID
            document.Properties("Document_Lock_Date").Value = Date.Now
            document.Properties("Document_Lock_Computer").Value = System.Environment.MachineName
            document.Save(dbs)
            RaiseRefreshCount(document)

            ProgressBarText = GetCaptionByKey("EditDocument")
            ProgressBarPercent = 90

            ' A detached serial letter has its data refreshed before the document opens for
            ' editing.
            If TypeOf document Is DocumentBase AndAlso document.IsSerialLetterDetached() Then
                Await document.RefreshSerialLetterData()
            End If

            document.EditDocument()
            document.Show()
            m_NewDocID = document.ID
        End Function

    End Class

End Namespace
