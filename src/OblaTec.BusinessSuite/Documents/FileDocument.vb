' Adds document-management actions to a file item: marking it visible to web users, replacing its
' stored file, saving versions, copying it into a standalone document, exporting Office files to
' PDF for an e-mail, and signing PDFs. The three replace actions and SignPdf all end in
' ReplaceDocument. ReplaceDocument copies the new file over the local copy. It then queues an
' optional version snapshot and the file sync into one DBScript transaction. Grid events from the
' relations, identifiers and protocol grids are routed through OnControlEvent and OnMenuItemClick.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.BusinessObjects.ProductBundles
Imports OblaTec.BW2Browser.Tools.OfficeIntegration
Imports OblaTec.BW2Global.UserApp
Imports Nortavex.Business
Imports Nortavex.Business.CRM.Documents
Imports Nortavex.Controls
Imports OblaTec.BW2Browser.DBItems
Imports OblaTec.BW2Browser.Forms.Wizards
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Report
Imports OblaTec.BW2Browser.BusinessObjects.Shared
Imports OblaTec.BW2Browser.Forms.ItemTypes
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.DocumentViewers
Imports OblaTec.BW2Browser.Report.DesignTime
Imports OblaTec.BW2Global
Imports OblaTec.BusinessSuite.Activities
Imports System.Runtime.CompilerServices
Imports OblaTec.BusinessSuite.Projects
Imports System.IO
Imports Nortavex.ObjectModel
Imports OblaTec.BW2Browser.Tools.OfficeIntegration.Excel
Imports OblaTec.BW2Browser.Tools.OfficeIntegration.Word
Imports Nortavex.DigitalSignature

Namespace Documents

	Public Class FileDocument
		Inherits DocumentBase

		Private Shared ReadOnly AdditionalRelationGuids As String() = {
			Constants.Accounts.Groups.Accounts.Guid,
			Constants.Accounts.Groups.Contacts.Guid,
			Constants.Projects.Groups.Projects.Guid,
			Constants.Products.Groups.Products.Guid,
			Constants.Products.Groups.ProductVariants.Guid,
			Constants.Organization.Groups.Employees.Guid,
			Constants.Organization.Groups.Companies.Guid,
			Constants.Organization.Groups.CompanySites.Guid,
			Constants.DocumentManagement.Objects.Document.Guid
		}

		''' <summary>
		''' Checks run in order. An already active document returns silently. Missing vNext
		''' integration, archived state or attachment status abort with a BW2CancelledException. The
		''' protocol entry and the flag are written only after the user confirms, so a declined
		''' confirmation leaves no protocol entry.
		''' </summary>
		<CallableAction(CallableActionMode.None)>
		Public Sub MarkAsWebActive()
			If IsWebActive Then Return
			If Not Portal.IsvNextIntegrationActive Then
				Throw New BW2CancelledException("vNext integration is required", Nothing)
			End If
			If IsArchived Then
				Throw New BW2CancelledException("Archived documents cannot be marked as web active", Nothing)
			End If
			If IsAttachment Then
				Throw New BW2CancelledException("Attachments cannot be marked as web active", Nothing)
			End If
			If Not DocumentWebActiveConfirmation.GetDocumentConfirmation(ID, Me) Then Return
			WriteDocumentProtocol(DocumentActionType.ReleaseForWebUser)
			Properties("Document_Web_Active").Value = True
		End Sub

		''' <summary>
		''' Unlike MarkAsWebActive, no preconditions are checked here. The revoke is logged and the
		''' flag cleared even when the document was not web active.
		''' </summary>
		<CallableAction(CallableActionMode.None)>
		Public Sub MarkAsWebInactive()
			WriteDocumentProtocol(DocumentActionType.RevokeForWebUser)
			Properties("Document_Web_Active").Value = False
		End Sub

		''' <summary>
		''' The relations and identifiers grids get open, translate and toolbar handling, and the
		''' protocol grid opens mutation details. Any other sender or event gets only the base
		''' handling.
		''' </summary>
		Protected Overrides Sub OnControlEvent(ByVal sender As Control, ByVal e As ControlEventArg)
			MyBase.OnControlEvent(sender, e)
			If sender.Name = "TreeGridRelations" OrElse sender.Name = "TGDocumentIdentifiers" Then
				If e.Name = "MenuItem.OpenItem" Then
					Dim treeGrid As TreeGrid = sender
					' Each selected grid ID is mapped back to its row to read
					' DocumentLink_Item_ID, so the linked item is opened rather than the link
					' record. Every selected row opens its own window.
					For Each selectedId As Long In treeGrid.GetSelectedIDs()
						Dim item As BusinessItem = treeGrid.OpenItem(CType(treeGrid.InnerTable.GetValue(treeGrid.InnerTable.GetRowIndex(selectedId, treeGrid.IDColumn), "DocumentLink_Item_ID"), Long), 0, BusinessItem.OpenStyle.Normal)
						item.Show()
					Next
					e.Handled = True
				ElseIf e.Name = "RefreshingData" Then
					' Fills Runtime_DisplayName from each row's linked item ID and business object
					' ID before the data is shown, so the grid lists item names instead of raw
					' IDs.
					CType(e, TreeGrid.RefreshingData).Table.FullTranslate(Me.Portal, "DocumentLink_Item_ID", "DocumentLink_Item_BOID", "Runtime_DisplayName", "Long")
				ElseIf e.Name = "MenuItemsRefreshed" Then
					' The relations grid offers the common relation types plus any added for the
					' current instance. The identifiers grid offers the identifier business
					' objects. These are the same lists that OnAddActionsMenu uses.
					If sender.Name = "TreeGridRelations" Then
						AddAdditionalToolbarItems(sender, Constants.Common.Relations.AdditionalRelationGuids.Concat(BusinessSuiteBase.GetAdditionalRelations(Portal.CurrentInstance)).ToArray(), False)
					Else
						AddAdditionalToolbarItems(sender, ActivityBase.IdentifiersBOGuids, False)
					End If
				End If
			ElseIf sender.Name = "TGDocumentProtocol" AndAlso e.Name = "MenuItem.OpenItem" Then
				Dim treeGrid As TreeGrid = sender
				Dim type As Byte = treeGrid.InnerTable.GetValue("Mutation_Type")
				' Only a Mutation_Type byte that is a defined DBMutationType opens the detail
				' item. Otherwise nothing opens, but the event is still marked handled, so the
				' base open handling does not run.
				If [Enum].IsDefined(GetType(DBMutationType), type) Then
					' The detail item receives this document's ID and the selected mutation ID
					' through runtime properties before it is shown.
					Dim i As BusinessItem = CreateItem("fc31cc6e-dca4-4088-a5d1-d44518685022", False)
					i.Properties("Runtime_Item_ID").Value = ID
					i.Properties("Runtime_SelectedMutation_ID").Value = treeGrid.SelectedItemID
					i.Show()
				End If
				e.Handled = True
			End If
		End Sub

		''' <summary>
		''' Queues a version record into the caller's DBScript without executing it, so the version
		''' commits together with whatever the caller queues next. An empty comment triggers a
		''' prompt. If the prompt yields Nothing, no version is queued, while an empty answer still
		''' queues one.
		''' </summary>
		Public Overridable Sub SaveAsVersion(ByVal dbs As DBScript, ByVal Comment As String)
			If Comment = "" Then
				Try
					Comment = InputBox("Remarks", DisplayFilename, "documentversion")
				Finally
					' The wait cursor is switched back on after the modal prompt, whether or not
					' the prompt throws, because ReplaceDocument calls this while its own
					' hourglass is active.
					Application.Hourglass()
				End Try
				If Comment Is Nothing Then Return
			End If
			Dim newVersion As DocumentVersion = CreateItem(Constants.DocumentManagement.Objects.DocumentVersion.Guid)
			newVersion.Properties("DocumentVersion_Document_ID").Value = Me.ID
			newVersion.Properties("DocumentVersion_Comment").Value = Comment
			newVersion.Properties("DocumentVersion_User_ID").Value = Portal.User.ID
			' The version takes the document's current modification date, size, hash and version
			' before the file is overwritten, so it describes the content being replaced.
			newVersion.Properties("DocumentVersion_Date").Value = Properties("Document_Modification_Date").Value
			newVersion.Properties("DocumentVersion_DisplayFilename").Value = DisplayFilename
			newVersion.Properties("DocumentVersion_Size").Value = Properties("Document_Size").Value
			newVersion.Properties("DocumentVersion_Hashcode").Value = Properties("Document_Hashcode").Value
			newVersion.Properties("DocumentVersion_Version").Value = Properties("Document_Version").Value

			' The storage path is derived from this document's GUID and display name. The file
			' server then records the file version under both GUIDs in the same script.
			Dim relPath As String = newVersion.GetPath(Me.GUID, Me.DisplayFilename)
			newVersion.Properties("DocumentVersion_Path").Value = relPath
			newVersion.SaveAndCloseToDBScript(dbs, False)
			Portal.FileServer.CreateDBFileVersion(Me.GUID, newVersion.GUID, dbs)
		End Sub

		<CallableAction(CallableActionMode.None)>
		Public Overridable Sub ReplaceDocumentFromFileSystem()
			' In interactive, non-silent mode, a failed write check is shown as a message and the
			' action stops. Otherwise the exception filter does not match and the exception
			' propagates to the caller.
			Try
				CheckWriteAccess()
			Catch ex As Exception When Application.Interactive AndAlso Not Silent AndAlso Not SuppressSubRequests
				MsgBox(ex.Message, "Prime")
				Return
			End Try
			' The replace is logged before the user picks a file, so a cancelled dialog still
			' leaves a protocol entry.
			WriteDocumentProtocol(DocumentActionType.Replace)
			Dim openFileDialog As New OpenFileDialog()
			openFileDialog.Title = GetCaptionByKey("BrowseFor") & " " & Portal.ConfigurationInfo.BusinessObjectInfos("d7cd96a8-bd8c-484f-a0ea-35bd005f9ab8").CurrentCaption
			openFileDialog.DereferenceLinks = True
			openFileDialog.CheckFileExists = True
			openFileDialog.Multiselect = False
			openFileDialog.Filter = "*.*|*"
			If (openFileDialog.ShowDialog() = DialogResult.OK) Then
				ReplaceDocument(openFileDialog.FileName)
			End If
		End Sub

		<CallableAction(CallableActionMode.None)>
		Public Overridable Sub ReplaceDocumentFromDocumentManagement()
			Try
				CheckWriteAccess()
			Catch ex As Exception When Application.Interactive AndAlso Not Silent AndAlso Not SuppressSubRequests
				MsgBox(ex.Message, "Prime")
				Return
			End Try

			' The browser starts from this document's display name. The picked document's file is
			' then copied over this one.
			Dim btn As MessageBoxButton = MessageBoxButton.Cancel
			Dim fileID As Long = Browse(Constants.DocumentManagement.Objects.Document.Guid, "/" & DisplayFilename, , "", btn)
			' Both OK and a non-zero ID are required. The other document is disposed once its copy
			' path is taken, so only the path reaches ReplaceDocument.
			If btn = MessageBoxButton.OK AndAlso fileID <> 0 Then
				Dim path As String = ""
				Using oben As FileDocument = OpenItem(fileID)
					path = oben.GetDocumentCopy()
				End Using
				ReplaceDocument(path)
			End If
		End Sub

		<CallableAction(CallableActionMode.None)>
		Public Overridable Sub ReplaceDocumentInDocumentManagement()
			Try
				CheckWriteAccess()
			Catch ex As Exception When Application.Interactive AndAlso Not Silent AndAlso Not SuppressSubRequests
				MsgBox(ex.Message, "Prime")
				Return
			End Try

			' This is the reverse direction: this document's file is copied over the picked
			' document. The write check above runs on this item, not on the target.
			Dim btn As MessageBoxButton = MessageBoxButton.Cancel
			Dim fileID As Long = Browse(Constants.DocumentManagement.Objects.Document.Guid, "/" & DisplayFilename, , "", btn)
			If btn = MessageBoxButton.OK AndAlso fileID <> 0 Then
				Dim path As String = GetDocumentCopy()
				Using oben As FileDocument = OpenItem(fileID)
					oben.ReplaceDocument(path)
				End Using
			End If
		End Sub

		''' <summary>
		''' Copies FileName over the local copy and records the change in one transaction: version
		''' snapshot if enabled, file copy, then SetFileSync, all committed by dbs.Execute. If the
		''' copy throws, Execute is not reached before the script is disposed.
		''' </summary>
		Public Overridable Sub ReplaceDocument(ByVal FileName As String)
			Try
				Application.Hourglass()
				Using dbs As DBScript = Portal.CreateDBScript()
				dbs.AddBeginTransaction()
				dbs.AddCommitAllTransactionsOnExecute()
				' The snapshot is queued before the file is overwritten, so its metadata still
				' reflects the previous content.
				If CBool(Properties("Document_Versions_AutoSave").Value) Then
					SaveAsVersion(dbs, GetCaptionByKey("FileReplacedByUser"))
				End If
				Dim sourceFile As String = FileName
				Dim targetPath As String = GetLocalCopyPath()
				' The path is built by plain concatenation, so GetLocalCopyPath must end with a
				' directory separator.
				Dim FullFilename As String = targetPath & DisplayFilename
				FileTools.AssertPathExists(FullFilename, True)
				' A read-only target would make File.Copy fail, so the flag is cleared for the
				' overwrite. The original attributes, including read-only, are restored in Finally
				' even if the copy throws.
				If System.IO.File.Exists(FullFilename) Then
					Dim fileinfo As New System.IO.FileInfo(FullFilename)
					Dim attributes As IO.FileAttributes = fileinfo.Attributes
					Try
						If (fileinfo.Attributes And IO.FileAttributes.ReadOnly) <> 0 Then
							fileinfo.Attributes = fileinfo.Attributes And Not IO.FileAttributes.ReadOnly
						End If
						System.IO.File.Copy(sourceFile, FullFilename, True)
					Finally
						fileinfo.Attributes = attributes
					End Try
				Else
					System.IO.File.Copy(sourceFile, FullFilename, True)
				End If
				' SetFileSync receives the source file name, not the local copy path.
				SetFileSync(FileName, dbs)
				dbs.Execute()
				End Using
			Finally
				Application.EndHourglass()
			End Try
		End Sub

		''' <summary>
		''' Copies this item's file and metadata into a new document through IDocumentService, owned
		''' by the current user, then opens it for writing. Document_Archive is passed as IsInvalid.
		''' The async call is blocked on with GetAwaiter().GetResult().
		''' </summary>
		<CallableAction(CallableActionMode.None)>
		Public Overridable Sub SaveToArchive()
			Dim fi As New FileInfo(GetDocumentCopy())
			Dim doc = New CreateDocumentParameters() With {
			.SourceFileFullPath = fi.FullName,
			.SourceFileDisplayName = fi.Name,
			.Name = Properties("Document_Name").ValueAsString,
			.Type = Properties("Document_Type").ValueAsString,
			.DocumentVersion = Properties("Document_Version").ValueAsString,
			.Subject = Properties("Document_Subject").ValueAsString,
			.Description = Properties("Document_Description").ValueAsString,
			.IsInvalid = Properties("Document_Archive").ValueAsBoolean,
			.VersionsAutoSave = Properties("Document_Versions_AutoSave").ValueAsBoolean,
			.FlagDimensionId = Properties("Document_Flag_Dimension_ID").ValueAsInt32,
			.PriorityDimensionId = Properties("Document_Priority_Dimension_ID").ValueAsInt32,
			.LanguageDimensionId = Properties("Document_Language_Dimension_ID").ValueAsInt32,
			.SerialLetterStatusId = Properties("Document_SerialLetter_Status_Dimension_ID").ValueAsInt32,
			.SerialLetterConfig = Properties("Document_SerialLetter_Data").ValueAsString,
			.OwnerId = Portal.User.ID
		}
			' The returned ItemUniqueId supplies both the ID and the business object ID needed to
			' open the new document.
			Dim documentId As ItemUniqueId = ContainerFactory.GetItem(Of IDocumentService)(Nothing).SaveAttachmentAsDocumentAsync(doc, UniqueId).GetAwaiter().GetResult()
			Dim item = OpenItem(documentId.Id, documentId.Boid, BusinessItem.OpenStyle.OpenForWrite)
			item.Show()
		End Sub

		''' <summary>
		''' Adds multi-item relation actions under the DocumentAdditionalRelations and
		''' DocumentIdentifiers menu keys, skipping any key that is absent. Relations created this
		''' way are DocumentLink items and use the same type lists as the grid toolbars.
		''' </summary>
		Public Shared Sub OnAddActionsMenu(ByVal sharedactions As SharedActions, ByVal ItemID As Long, ByVal boi As BusinessObjectInfo)
			If sharedactions.MenuItem.KeyExists("DocumentAdditionalRelations") Then
				Dim addRelMI = sharedactions.MenuItem("DocumentAdditionalRelations")
				BusinessSuiteBase.AddSharedMultiItemRelationAction(sharedactions, addRelMI, Constants.Common.Relations.AdditionalRelationGuids.Concat(BusinessSuiteBase.GetAdditionalRelations(boi.Portal)).ToArray(), Constants.DocumentManagement.Objects.DocumentLink.Guid)
			End If

			If sharedactions.MenuItem.KeyExists("DocumentIdentifiers") Then
				Dim addRelMIIds = sharedactions.MenuItem("DocumentIdentifiers")
				BusinessSuiteBase.AddSharedMultiItemRelationAction(sharedactions, addRelMIIds, ActivityBase.IdentifiersBOGuids, Constants.DocumentManagement.Objects.DocumentLink.Guid)
			End If
		End Sub

		Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As MouseButtons)
			' Only a left click on a key containing "Create:" creates a relation, and only when
			' the item is writable and has a non-zero ID. Everything else goes to the base
			' handler.
			If button = MouseButtons.Left AndAlso Key.IndexOf("Create:", StringComparison.InvariantCultureIgnoreCase) >= 0 AndAlso Not [ReadOnly] AndAlso ID <> 0 Then
				Dim BO = Nothing
				' The business object text is whatever follows the first "Create:". For example,
				' "X:Create:abc" and "Create:abc" both give "abc".
				If Key.IndexOf("Create:", StringComparison.InvariantCultureIgnoreCase) > 0 Then
					BO = Key.Substring(Key.IndexOf("Create:", StringComparison.InvariantCultureIgnoreCase) + "Create:".Length)
				Else
					BO = Key.Substring("Create:".Length)
				End If
				' The first toolbar item whose relation helper accepts the business object handles
				' the click, and the loop stops there.
				For Each t As String In AdditionalToolbarItems
					Dim dummyArray() As String
					If CreateTreeGridRelationFromIdentifiersOrTags(t, BO, Key, dummyArray, "DocumentLink_Item_ID") Then
						Exit For
					End If
				Next
			Else
				MyBase.OnMenuItemClick(Key, button)
			End If
		End Sub

		<CallableAction(CallableActionMode.None)>
		Public Sub SendAsPdf()
			If Not Application.Interactive Then

				Throw New InvalidOperationException("Export of MS Office documents in pdf format is supported on the client only")
			End If
			WriteDocumentProtocol(DocumentActionType.SendAsPDF)
			Dim Email As BusinessItem = Nothing
			Dim tmpPdfFileFullName As String = Nothing
			Dim docFileFullName As String = Nothing
			Try
				Application.Hourglass()
				Application.StatusProgressVisible = True
				docFileFullName = GetDocumentCopy()
				tmpPdfFileFullName = Path.Combine(Portal.TempPath, $"{Path.GetFileNameWithoutExtension(docFileFullName)}.pdf")
				Application.StatusProgressPercent = 10
				Dim documentType As String = CStr(Properties("Document_Type").Value)
				If Not String.IsNullOrEmpty(documentType) Then
					' Excel extensions are matched ignoring case. The Word, text, HTML and .pdf
					' checks below use the default String.Compare, which is case-sensitive.
					If String.Compare(documentType, ".xls", True) = 0 OrElse String.Compare(documentType, ".xlsx", True) = 0 OrElse String.Compare(documentType, ".csv", True) = 0 Then
						If Excel.Application.ExcelInstalled Then
							Dim workbook As Excel.Workbook = Nothing
							Try
								workbook = New Excel.Workbook(Portal, docFileFullName, AccessMethod.Open)
								Application.StatusProgressPercent = 50
								workbook.InnerWorkbook.ExportAsFixedFormat(Type:=0, FileName:=tmpPdfFileFullName, OpenAfterPublish:=False)
								Application.StatusProgressPercent = 80
							Finally
								If workbook IsNot Nothing Then
									workbook.Close(True)
									workbook = Nothing
								End If
							End Try
						Else
							MsgBox(Tools.OfficeIntegration.Utilities.GetApplicationNotInstalledCaption(Portal, "Excel"), "Prime")
							tmpPdfFileFullName = Nothing
						End If
					ElseIf String.Compare(documentType, ".doc") = 0 OrElse String.Compare(documentType, ".docx") = 0 OrElse String.Compare(documentType, ".txt") = 0 OrElse String.Compare(documentType, ".html") = 0 OrElse String.Compare(documentType, ".htm") = 0 Then
						If Word.Application.WordInstalled Then
							Dim document As Tools.OfficeIntegration.Word.Document = Nothing
							Try
								document = New Tools.OfficeIntegration.Word.Document(Portal, docFileFullName, AccessMethod.Open)
								Application.StatusProgressPercent = 50
								' A serial letter has its document infos linked to the opened Word
								' document before the export.
								If IsSerialLetter() Then serialLetterDocumentService.Value.LinkDocumentInfos(document, docFileFullName)
								document.InnerDocument.ExportAsFixedFormat(ExportFormat:=17, OutputFileName:=tmpPdfFileFullName, OpenAfterExport:=False)
								Application.StatusProgressPercent = 80
							Finally
								If document IsNot Nothing Then
									document.Close(False)
									document = Nothing
								End If
							End Try
						Else
							MsgBox(Tools.OfficeIntegration.Utilities.GetApplicationNotInstalledCaption(Portal, "Word"), "Prime")
							tmpPdfFileFullName = Nothing
						End If
					ElseIf String.Compare(documentType, ".pdf") = 0 Then
						' The copy itself is attached. The Finally block compares paths, so this
						' copy is not deleted.
						tmpPdfFileFullName = docFileFullName
					Else

						MsgBox("DocumentSendAsPdfSupportsOfficeDocuments", "Prime")
						tmpPdfFileFullName = Nothing
					End If
				End If
				' A null path after an unsupported type or a missing Office application skips the
				' e-mail. The user has already been shown a message in those cases.
				If Not String.IsNullOrEmpty(tmpPdfFileFullName) Then
					Using dbs = Portal.CreateDBScript()
						dbs.AddBeginTransaction()
						dbs.AddCommitAllTransactionsOnExecute()

						Email = Portal.CreateItem(Portal.EmailBusinessObjectGUID, False)
						Email.Properties("Activity_Subject").ManagedValue = Me.DisplayFilename
						Email.SaveAndCloseToDBScript(dbs, False)

						' The attachment references the e-mail through its UniqueId because the
						' e-mail is queued in the same script and not yet executed.
						Dim emailResolvedID As ResolveID = New ResolveID(Email.UniqueId, True)
						ContainerFactory.GetItem(Of IDocumentService)().CreateAttachment(dbs, emailResolvedID, tmpPdfFileFullName, 0, Nothing, Nothing, False)
						dbs.Execute()
					End Using
				End If
			Catch ex As Exception
				Email = Nothing
				Portal.Trace.Log(ex, "Failed to export document to pdf", Me)
				MsgBox("BW2RunExportFailed", "Prime")
			Finally
				' Only a temp file produced by this method is deleted. A failed delete is logged
				' rather than thrown, so it cannot mask the export result.
				If Not String.IsNullOrEmpty(tmpPdfFileFullName) AndAlso String.Compare(tmpPdfFileFullName, docFileFullName) <> 0 Then
					Try
						File.Delete(tmpPdfFileFullName)
					Catch ex As Exception
						Portal.Trace.Log(ex, "Failed to delete temporary pdf file")
					End Try
				End If
				Application.StatusProgressVisible = False
				Application.EndHourglass()
			End Try
			' The Catch clears Email, so the e-mail opens only when the whole export and save
			' succeeded, and after the hourglass has ended.
			If Email IsNot Nothing Then Portal.OpenItem(Email.GUID).Show()
		End Sub

		''' <summary>
		''' Returns a temp-folder file named after the document copy with the Document_Type
		''' extension. For example, copy Offer.docx with type .docx gives TempPath\Offer.docx. An
		''' existing file of that name has its attributes reset and is deleted first.
		''' </summary>
		Public Function GetFileCopy() As String
			If Not Application.Interactive Then
				Throw New InvalidOperationException("File Copy of MS Office documents is supported on the client only")
			End If

			Dim documentPath As String = GetDocumentCopy()
			Dim type As String = CStr(Properties("Document_Type").Value)
			Dim fileName = Path.Combine(Portal.TempPath, Path.GetFileNameWithoutExtension(documentPath) & type)
			If File.Exists(fileName) Then
				File.SetAttributes(fileName, FileAttributes.Normal)
				File.Delete(fileName)
			End If
			If Not IsSerialLetter() Then
				' A file that is not a serial letter is copied unchanged.
				File.Copy(documentPath, fileName)
				Return fileName
			Else
				' A serial letter needs Word. Without Word this throws with the not-installed
				' caption, before the cursor or progress bar change.
				If Not Word.Application.WordInstalled Then
					Throw New InvalidOperationException(Utilities.GetApplicationNotInstalledCaption(Portal, "Word"))
				End If
				Dim document As Tools.OfficeIntegration.Word.Document = Nothing
				Try
					Application.Hourglass()
					Application.StatusProgressVisible = True
					document = New Tools.OfficeIntegration.Word.Document(Portal, documentPath, AccessMethod.Open)
					Application.StatusProgressPercent = 50
					' The infos are linked and then unlinked before SaveAs, and the document is
					' closed without saving, so the original copy is not written back.
					serialLetterDocumentService.Value.LinkDocumentInfos(document, documentPath)
					Application.StatusProgressPercent = 80
					serialLetterDocumentService.Value.UnlinkDocumentInfos(document)
					document.SaveAs(fileName, Tools.OfficeIntegration.Word.Document.SaveFormat.Document)
					Application.StatusProgressPercent = 100
					Return fileName
				Finally
					If document IsNot Nothing Then
						document.Close(False)
						document = Nothing
					End If
					Application.StatusProgressVisible = False
					Application.EndHourglass()
				End Try
			End If
		End Function

		<CallableAction(CallableActionMode.None)>
		Public Sub SignPdf()
			Dim docType As String = CStr(Properties("Document_Type").Value)
			If Not ".PDF".Equals(docType, StringComparison.InvariantCultureIgnoreCase) Then
				Throw New InvalidOperationException("Digital signature is supported only for .pdf files")
			End If

			Dim tmpPdfFileFullName As String = Nothing
			Dim docFileFullName As String = Nothing
			Dim sourceFileFullPath As String = Nothing
			Try
				Application.Hourglass()
				Application.StatusProgressVisible = True
				docFileFullName = GetDocumentCopy()
				tmpPdfFileFullName = Path.Combine(Portal.TempPath, $"{Path.GetFileNameWithoutExtension(docFileFullName)}.pdf")
				' The signer reads from a path in the local copy folder built from the copy's base
				' name plus .pdf, not from the path GetDocumentCopy returned.
				sourceFileFullPath = Path.Combine(GetLocalCopyPath(), $"{Path.GetFileNameWithoutExtension(docFileFullName)}.pdf")
				' The read-only flag on that file is cleared before signing. Both it and the temp
				' output are deleted in Finally, and delete failures are only logged.
				If File.Exists(sourceFileFullPath) Then
					Dim fileinfo As New System.IO.FileInfo(sourceFileFullPath)
					If (fileinfo.Attributes And IO.FileAttributes.ReadOnly) <> 0 Then
						fileinfo.Attributes = fileinfo.Attributes And Not IO.FileAttributes.ReadOnly
					End If
				End If
				Application.StatusProgressPercent = 20
				If Not String.IsNullOrEmpty(tmpPdfFileFullName) Then
					Dim digitalSigner = ContainerFactory.GetItem(Of IDigitalSigningServiceFactory)(Nothing).GetDigitalSigningService(Portal.User.UniqueId)
					digitalSigner.SignPDF(sourceFileFullPath, tmpPdfFileFullName)
					Application.StatusProgressPercent = 60
					ReplaceDocument(tmpPdfFileFullName)
					Application.StatusProgressPercent = 90
				End If
			Catch ex As Exception
				MsgBox(ex.Message, "Prime")
			Finally
				If Not String.IsNullOrEmpty(tmpPdfFileFullName) Then
					Try
						File.Delete(tmpPdfFileFullName)
					Catch ex As Exception
						Portal.Trace.Log(ex, "Failed to delete temporary pdf file")
					End Try
				End If
				If Not String.IsNullOrEmpty(sourceFileFullPath) Then
					Try
						File.Delete(sourceFileFullPath)
					Catch ex As Exception
						Portal.Trace.Log(ex, "Failed to delete temporary pdf file")
					End Try
				End If
				Application.StatusProgressVisible = False
				Application.EndHourglass()
			End Try
		End Sub

	End Class
End Namespace
