' Stores, versions and secures files held by a document business item on the portal's file server,
' and adds file lock, security and menu handling on the client side. Check-out locks the item and
' downloads the file to a per-document local folder. Check-in or PutFile uploads a snapshot copy
' and releases the lock, and the uploaded copy is moved into a local copy cache that later reads
' reuse when its hash still matches. Transfers run through LongTermAction, which can hand the work
' to a background thread while the calling thread pumps events and a timer drives the progress
' item. Read, write and delete rights are worked out in OnAfterOpen from a security table that
' OnOpenItemInternal queues under the key "<ID>_ItemSecurity", and CheckWriteAccess and
' InvokeDefaultAction later read those rights.
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Forms
Imports System.IO

Imports OblaTec.BusinessSuite.Common
Imports Nortavex.Business
Imports Nortavex.BW2Client.Extensions
Imports Nortavex.Business.CRM.Documents
Imports System.Threading
Imports Nortavex.Utils
Imports Nortavex.Ebics.BusinessClasses
Imports System.Runtime.CompilerServices

Namespace Documents
''' <summary>
''' Business item behind both linked documents and attachments; IsAttachment, read from
''' Document_IsAttachment, selects the link type, security defaults and which fields stay editable.
''' </summary>
Public Class DocumentBase
	Inherits BusinessSuiteBase
	Implements OblaTec.BW2Browser.BusinessObjects.AttachmentItem


	''' <summary>
	''' While True, OnPropertyChanged skips its own handling and also the base class call.
	''' </summary>
	Friend m_IgnorePropertyChange As Boolean = False
	Dim m_AutoSaveVersion As Boolean = False
	''' <summary>
	''' When True, CheckOut downloads without opening the file, OpenSerialLetter closes the document
	''' straight away, and PutFile writes size, revision and hash through ManagedValue.
	''' </summary>
	Public m_CheckOutWithoutOpen As Boolean = False
	''' <summary>
	''' Permission flags for the current user, first filled by OnAfterOpen and then read by
	''' CheckWriteAccess and InvokeDefaultAction.
	''' </summary>
	Dim m_wc As New DocumentWorkflowStatus.WorkflowContext()
	Private m_IsAccountingSourceDocument As Boolean
	''' <summary>
	''' Set by any change of the serial letter status, so PutFile also unlinks document infos from a
	''' word-processor file that is not an active serial letter anymore.
	''' </summary>
	Private m_SerialLetterStatusChanged As Boolean = False
	''' <summary>
	''' Resolved from the container on first use only, so items that never copy a document never
	''' resolve the service.
	''' </summary>
	Private ReadOnly documentService As Lazy(Of IDocumentService) = New Lazy(Of IDocumentService)(Function() Nortavex.ContainerFactory.GetItem(Of IDocumentService)(Nothing))
	Protected ReadOnly serialLetterDocumentService As Lazy(Of ISerialLetterDocumentService) = New Lazy(Of ISerialLetterDocumentService)(Function() Nortavex.ContainerFactory.GetItem(Of ISerialLetterDocumentService)(Nothing))

	''' <summary>
	''' Win32 error code that Process.Start reports when no application is registered for the file;
	''' OpenDocument uses it to pick its fallbacks.
	''' </summary>
	Public Const ERROR_NO_ASSOCIATION As Int32 = 1155

	''' <summary>
	''' Accounting source parent handed over by SetAttachmentParent; for a new attachment
	''' OnSaveInternal turns it into an accounting source document record.
	''' </summary>
	Protected m_SourceDocumentItem As IAttachmentAccountingSourceDocument

#Region "long term parameters"
	''' <summary>
	''' ThreadStart takes no arguments, so LongTermAction stores the command and both paths here
	''' before BG_Method runs, possibly on another thread.
	''' </summary>
	Private m_BG_Localpath As String
	Private m_BG_Remotepath As String
	Private m_BG_Cmd As String
	''' <summary>
	''' Byte total and position from the latest file server progress callback, used to compute
	''' m_progressValue.
	''' </summary>
	Private m_LongSize As Long = 0
	Private m_LongOffset As Long = 0
#End Region

	Public ReadOnly Property IsArchived As Boolean
		Get
			Return Properties("Document_IsArchived").ValueAsBoolean
		End Get
	End Property
	Public ReadOnly Property IsAttachment As Boolean
		Get
			Return Properties("Document_IsAttachment").ValueAsBoolean
		End Get
	End Property

	Public ReadOnly Property IsAccountingSourceDocument As Boolean
		Get
			Return m_IsAccountingSourceDocument
		End Get
	End Property

	Public ReadOnly Property IsWebActive As Boolean
		Get
			Return Properties("Document_Web_Active").ValueAsBoolean
		End Get
	End Property

	''' <summary>
	''' Unlike GetLocalCopyFullPath, Path.Combine adds a separator when one is missing.
	''' </summary>
	Public Function GetPathFile() As String
		Return Path.Combine(GetLocalCopyPath(), DisplayFilename)
	End Function

	''' <summary>
	''' Throws for archived items, for accounting source documents and when the item lacks write
	''' rights or is read-only, in that order, so the first matching reason is the one reported.
	''' </summary>
	Public Sub CheckWriteAccess()
		If IsArchived Then
			Throw New BW2SecurityException("ArchivedDocumentText")
		End If

		If (m_IsAccountingSourceDocument) Then
			Throw New BW2SecurityException("LegalSourceDocument.NoChangeOrDeletePermissions")
		End If

		' The ReadOnly flag counts as well, because OnCreate and OnAfterOpen set it for items
		' locked by others or lacking property rights.
		If (m_wc.CanWrite = False OrElse [ReadOnly]) Then
			Throw New BW2SecurityException("no write permission")
		End If
	End Sub

	''' <summary>
	''' Asks the file manager how strongly the file name is blocked: level 1 refuses access
	''' outright, level 2 asks the user, and any other level lets the call return.
	''' </summary>
	Private Sub CheckAccess(fullfilename As String)
		Dim AccessLevel As Integer

		AccessLevel = Application.FileManager.BlockingLevel(fullfilename)
		' Level 1 gives no choice; the exception carries the file name for the translated message.
		If (AccessLevel = 1) Then
			Dim blockedException As New BW2SecurityException(Me.GetCaptionByKey("FileAccessBlockedFor"))
			blockedException.TranslationItem("Filename") = fullfilename
			Throw blockedException

		ElseIf (AccessLevel = 2) Then
			Dim Fields As IDictionary = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)

			Fields("Filename") = fullfilename
			' The custom captions put ContinueAnyway on OK and Cancel on Cancel, with Cancel as
			' the default; choosing Cancel raises a cancellation that wraps the security
			' exception.
			If (Me.MsgBox("BlockedFileAccessRequest", "FileAccess", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OkCancel_DefaultCancel, Fields, "ContinueAnyway;Cancel") = MessageBoxButton.Cancel) Then
				Dim innerException As New BW2SecurityException(Me.GetCaptionByKey("FileAccessBlockedFor"))
				innerException.TranslationItem("Filename") = fullfilename
				Throw New OblaTec.BW2Browser.BusinessObjects.BW2CancelledException(Me.GetCaptionByKey("UserDeniedAccess"), innerException)
			End If
		End If
	End Sub

	''' <summary>
	''' Lets the owner or an admin edit the item security entries and stores the chosen security
	''' dimension together with the entry rows in a single transaction.
	''' </summary>
	<CallableAction(CallableActionMode.OpenForWrite)>
	Public Sub SetSecurity()
		Dim OwnerID As Int64 = Properties("Document_Personnel_ID").ValueAsInt64

		If (HasUserSetSecurityPermission(OwnerID) = False) Then
			Throw New BW2SecurityException("No Operation Permission")
		End If

		' The current entries are loaded so the dialog starts from what is stored.
		Dim oldSecurityItems = DataTableProviderHelper.GetTableRows(Portal.GetTable($"
SELECT *
FROM terpItemsSecuritySettings
WHERE ItemSecuritySetting_Related_Item_ID={ID}"))

		Dim securitySettingController = New SecurityManageController(Portal)
		' Each row becomes an ItemSecuritySetting that the controller can show and edit.
		Dim newSecurityItems = oldSecurityItems.Select(Function(c) New ItemSecuritySetting With {.ItemId = c.AsInt64("ItemSecuritySetting_Item_ID"), .ItemBOID = c.AsInt64("ItemSecuritySetting_Item_BOID"), .TypeId = c.AsInt64("ItemSecuritySetting_Type_Dimension_ID"), .CanWrite = c.AsBoolean("ItemSecuritySetting_CanWrite"), .CanDelete = c.AsBoolean("ItemSecuritySetting_CanDelete")})
		Dim result = securitySettingController.GetSecuritySettings(Me, newSecurityItems)

		' Item1 holds the chosen security dimension ID and Item2 the edited entries; zero in Item1
		' means nothing is written.
		If result.Item1 <> 0 Then
			Dim documentSecurityCustomId As Int64 = Portal.GetItemIDbyGUID("ce90a02a-ef4c-44e7-9876-62a9880d3f3a")
			' Despite its name, this records whether the value before the update was the custom
			' dimension, because it is read before the new value is assigned.
			Dim valueChanged = (Nortavex.Business.Constants.DocumentManagement.Dimensions.DocumentSecurityCustom.Id = Properties("Document_Private_Dimension_ID").ValueAsInt64)
			Properties("Document_Private_Dimension_ID").Value = result.Item1
			Dim customSecurity As Boolean = Properties("Document_Private_Dimension_ID").Value = Nortavex.Business.Constants.DocumentManagement.Dimensions.DocumentSecurityCustom.Id
			Dim deleteSets As Boolean = False
			Dim insertSets As Boolean = False

			' Leaving custom deletes the stored entries, switching to custom inserts the new ones,
			' and staying on custom replaces them by deleting and then inserting; any other case
			' writes neither.
			If Properties("Document_Private_Dimension_ID").HasChanged Then
				If valueChanged Then
					deleteSets = True
				ElseIf customSecurity Then
					insertSets = True
				End If
			Else
				If customSecurity Then
					insertSets = True
					deleteSets = True
				End If
			End If

			' Deletes, inserts and the document save share one transactional script, so a failure
			' leaves the old entries in place.
			Using dbs = Portal.CreateTransactionalDBScript()
				If deleteSets Then
					dbs.AddDeleteItemsUnchecked("SELECT ItemSecuritySetting_ID,ItemSecuritySetting_BOID FROM terpItemsSecuritySettings WHERE ItemSecuritySetting_Related_Item_ID=" & ID, Portal.GetItemIDbyGUID("7a5fe7cd-cbcc-4f81-b83a-47ecc2c21abc"))
				End If

				If insertSets Then
					For Each securitySetting In result.Item2
						Dim newSecuritySetting As BusinessItem = Portal.CreateItem("7a5fe7cd-cbcc-4f81-b83a-47ecc2c21abc", True)
						newSecuritySetting.Properties("ItemSecuritySetting_Related_Item_ID").Value = Me.ID
						newSecuritySetting.Properties("ItemSecuritySetting_Item_BOID").Value = securitySetting.ItemBOID
						newSecuritySetting.Properties("ItemSecuritySetting_Item_ID").Value = securitySetting.ItemId
						newSecuritySetting.Properties("ItemSecuritySetting_Type_Dimension_ID").Value = securitySetting.TypeId
						newSecuritySetting.Properties("ItemSecuritySetting_CanWrite").Value = securitySetting.CanWrite
						newSecuritySetting.Properties("ItemSecuritySetting_CanDelete").Value = securitySetting.CanDelete
						newSecuritySetting.SaveAndCloseToDBScript(dbs, False)
					Next
				End If

				' The document is saved in the same script so its dimension change commits
				' together with the entries.
				Me.SaveAndCloseToDBScript(dbs, False)
				dbs.Execute()
			End Using
		End If
	End Sub

	''' <summary>
	''' Only admins and the user named in Document_Personnel_ID may change security.
	''' </summary>
	Private Function HasUserSetSecurityPermission(ownerId As Int64) As Boolean
		Return (Me.Portal.User.IsAdmin OrElse ownerId = Me.Portal.User.ID)
	End Function

	''' <summary>
	''' Saves a copy of the current file under a path chosen in a save dialog and logs a Copy
	''' protocol entry.
	''' </summary>
	<CallableAction(CallableActionMode.OpenForWrite)>
	Public Overridable Sub SaveCopyAs() Implements OblaTec.BW2Browser.BusinessObjects.AttachmentItem.SaveCopyAs
		Dim fullfilename As String = ""

		Try
			' The hourglass is cleared so the dialog can be used, and the Finally block brings it
			' back even if the dialog throws.
			Me.Application.EndHourglass()

			fullfilename = Me.SaveAsDialog("AttachmentSaveCopyAs", Me.DisplayFilename, "")
		Finally
			Me.Application.Hourglass()
		End Try

		If (fullfilename <> "") Then
			WriteDocumentProtocol(DocumentActionType.Copy)
			Dim src As String = Me.GetDocumentCopy()
			' An existing target may be read-only, so its attributes are reset first or
			' File.Delete would fail.
			If File.Exists(fullfilename) Then
				File.SetAttributes(fullfilename, FileAttributes.Normal)
				File.Delete(fullfilename)
			End If
			File.Copy(src, fullfilename)
			Dim fi = New FileInfo(fullfilename)
			' GetDocumentCopy marks cached copies read-only, and File.Copy carries that attribute
			' over, so it is cleared on the user's copy.
			fi.Attributes = fi.Attributes And Not FileAttributes.ReadOnly

		End If
	End Sub

	''' <summary>
	''' Checkout document and change state
	''' </summary>
	<CallableAction(CallableActionMode.OpenForWrite)>
	Public Overridable Sub CheckOut() Implements OblaTec.BW2Browser.BusinessObjects.AttachmentItem.CheckOut
		' Errors from the access and write checks are shown as a message and end the method only
		' in interactive, non-silent runs with sub-requests allowed; otherwise the exception
		' reaches the caller.
		Try
			Me.CheckAccess(Me.DisplayFilename)
		Catch ex As Exception When Me.Application.Interactive AndAlso (Me.Silent = False) AndAlso (Me.SuppressSubRequests = False)
			Me.MsgBox(ex.Message, "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")

			Exit Sub
		End Try

		Try
			Me.CheckWriteAccess()
		Catch ex As Exception When Me.Application.Interactive AndAlso (Me.Silent = False) AndAlso (Me.SuppressSubRequests = False)
			Me.MsgBox(ex.Message, "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")

			Exit Sub
		End Try
		' IsSerialLetterDocumentOpened returns False in the code shown, so this guard does not
		' stop the check-out.
		If (IsSerialLetter() AndAlso IsSerialLetterDocumentOpened()) Then
			Me.MsgBox("PromptOnlyOpenSingleSerialLetter", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
			Exit Sub
		End If
		' The lock fields are written after Lock() and only persist with the Save further down.
		Lock()
		Properties("Document_Lock_User_ID").Value = Portal.User.ID
		Properties("Document_Lock_Date").Value = Date.Now
		Properties("Document_Lock_Computer").Value = System.Environment.MachineName
		' The item is set read-only while the file is checked out to this user.
		Me.ReadOnly = True

		Dim filename As String

		filename = GetLocalCheckoutFileName()

		FileTools.AssertPathExists(filename, True)

		Try
			' GetFile may copy the file from the local copy cache when the hashes match; a
			' cancelled download closes the item without saving, so the lock fields are not
			' persisted.
			LongTermAction("GetFile", String.Empty, filename)
		Catch ex As BW2CancelledException
			Me.Close()

			Exit Sub
		End Try


		' Persists the lock fields; OnSaveInternal then posts a LockEvent because
		' Document_Lock_User_ID changed.
		Me.Save()
		Me.IncrementCheckout()

		CreateDocumentInfos(filename)

		' Serial letter infos are written before opening, so the word processor finds them next to
		' the file.
		If m_CheckOutWithoutOpen = False Then OpenDocument(filename, "edit")
	End Sub

	''' <summary>
	''' Marks the parent item as busy in the document attachment manager; only attachments linked to
	''' exactly one item take part, and any error is swallowed so the check-out goes on.
	''' </summary>
	Private Sub IncrementCheckout()
		Try

			If (Me.ID <> 0) AndAlso Me.IsAttachment AndAlso TypeOf Me.Application.FileManager.AttachmentManager Is DocumentAttachmentManager Then
				Dim tBits As Table

				tBits = Me.Portal.GetTableNoCacheUpdate("SELECT Item_ID, Item_BOID FROM terpDocumentsLinks INNER JOIN tbw2Items ON Item_ID=DocumentLink_Item_ID WHERE DocumentLink_Document_ID=" & ID)
				' Only a single link identifies the parent without doubt, so zero or several links
				' skip the busy flag.
				If (tBits.RowCount = 1) Then
					CType(Me.Application.FileManager.AttachmentManager, DocumentAttachmentManager).ModifyBusy(CLng(tBits.GetValue(0, 0)), True)
				End If
			End If
		Catch

		End Try

	End Sub

	''' <summary>
	''' Counterpart of IncrementCheckout, called when the lock is released by UndoCheckOut or
	''' PutFile.
	''' </summary>
	Private Sub DecrementCheckout()
		Try

			If (Me.ID <> 0) AndAlso Me.IsAttachment AndAlso TypeOf Me.Application.FileManager.AttachmentManager Is DocumentAttachmentManager Then
				Dim tBits As Table

				tBits = Me.Portal.GetTableNoCacheUpdate("SELECT Item_ID, Item_BOID FROM terpDocumentsLinks INNER JOIN tbw2Items ON Item_ID=DocumentLink_Item_ID WHERE DocumentLink_Document_ID=" & ID)
				If (tBits.RowCount = 1) Then
					CType(Me.Application.FileManager.AttachmentManager, DocumentAttachmentManager).ModifyBusy(CLng(tBits.GetValue(0, 0)), False)
				End If
			End If
		Catch

		End Try

	End Sub

	''' <summary>
	''' perform the actual user choice, and can also be used if no user choice is requested
	''' </summary>
	<CallableAction(CallableActionMode.OpenForWrite)>
	Public Overridable Sub EditDocument() Implements OblaTec.BW2Browser.BusinessObjects.AttachmentItem.EditDocument
		' Checks out an unlocked document, reopens the local file when this user holds the lock on
		' this machine, and otherwise reports who holds the lock.
		If (IsSerialLetter() AndAlso IsSerialLetterDocumentOpened()) Then
			Me.MsgBox("PromptOnlyOpenSingleSerialLetter", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
			Exit Sub
		End If

		If Application.ProgressBarProvider.ProgressBarVisible Then
			Application.ProgressBarProvider.ProgressBarText = GetCaptionByKey("EditDocument")
			Application.ProgressBarProvider.ProgressBarPercent = 90
		End If

		' An empty lock field means nobody holds the document, so a full check-out with download
		' is done.
		If (Properties("Document_Lock_User_ID").IsEmpty) Then
			CheckOut()
		Else
			' The lock counts as local only when both the user ID and the machine name match;
			' machine names are compared without regard to case.
			If (CLng(Properties("Document_Lock_User_ID").Value) = Portal.User.ID AndAlso String.Equals(Properties("Document_Lock_Computer").ValueAsString, System.Environment.MachineName, StringComparison.InvariantCultureIgnoreCase)) Then
				' The lock is still recorded, but the checked-out file is gone from this machine,
				' so there is nothing to open.
				If Not File.Exists(GetLocalCheckoutFileName()) Then
					Me.MsgBox("NoLocalDocumentAvailable", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
					Exit Sub
				End If

				If (CLng(Properties("Document_Lock_User_ID").Value) = 0) Then
					If Lock() Then
						Properties("Document_Lock_User_ID").Value = Portal.User.ID
						Properties("Document_Lock_Date").Value = Date.Now
						Properties("Document_Lock_Computer").Value = System.Environment.MachineName


						CheckAccess(Me.DisplayFilename)

						CreateDocumentInfos(GetLocalCheckoutFileName())

						OpenDocument(GetLocalCheckoutFileName(), "edit")
					End If
				Else
					CheckAccess(Me.DisplayFilename)

					CreateDocumentInfos(GetLocalCheckoutFileName())

					OpenDocument(GetLocalCheckoutFileName(), "edit")
				End If
			Else
				' Same user but another machine: the file there cannot be reached, so only a
				' message is shown.
				If (CLng(Properties("Document_Lock_User_ID").Value) = Portal.User.ID) Then
					Me.MsgBox("LockedOnOtherMachine", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")

					Exit Sub
				Else
					Dim Fields As IDictionary = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)

					Fields("UserName") = Portal.Cache.GetItemTextMedium(CLng(Properties("Document_Lock_User_ID").Value))
					Me.MsgBox("LockedByOtherUser", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Fields, "")
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' Logs a Print protocol entry and sends the current copy to the shell print verb, or to
	''' OpenSerialLetter for serial letters.
	''' </summary>
	<CallableAction(CallableActionMode.OpenReadOnly)>
	Public Overridable Sub PrintDocument() Implements OblaTec.BW2Browser.BusinessObjects.AttachmentItem.PrintDocument
		WriteDocumentProtocol(DocumentActionType.Print)

		OpenDocument(Me.GetDocumentCopy(), "print")
	End Sub

	''' <summary>
	''' Queues a restore job for archived documents instead of restoring inline; a document that is
	''' not archived is left alone.
	''' </summary>
	<CallableAction(CallableActionMode.OpenForWrite)>
	Public Overridable Sub RestoreFromArchive()
		If (Me.IsArchived) Then
			Using dbs As OblaTec.BW2Browser.Database.DBScript = OblaTec.BW2Browser.Portal.CurrentInstance.CreateDBScript()
				dbs.AddBeginTransaction()
				dbs.AddCommitAllTransactionsOnExecute()

				Dim para As New Specialized.NameValueCollection()

				para("ItemID") = Me.ID.ToString()
				para("ItemBOID") = CType(Me.Properties("Document_BOID").Value, Long).ToString()
				para("UserID") = Portal.User.ID
				para("Action") = "restore"

				' The job gets a new GUID as its key and runs later in the job engine, within the
				' same transaction as the script.
				OblaTec.BW2Browser.JobEngine.JobEngine.AddJobToDBScript(dbs, "ArchiveDocuments", System.Guid.NewGuid.ToString(), para, 0L, "")
				dbs.Execute()
			End Using
		End If
	End Sub

	''' <summary>
	''' Queues archive jobs for the selected documents after a backup warning that must be answered
	''' Yes; with no selection the warning and the loop are both skipped.
	''' </summary>
	<CallableAction(CallableActionMode.SharedAction)>
	Public Shared Sub ArchiveDocuments(aci As OblaTec.BW2Browser.BusinessObjects.ActionCallerInfo)
		If aci.RelatedItemIDRange.Length > 0 Then
			' Show warning msg
			If aci.GetCallingBusinessItem(True).MsgBox("DocumentArchiveDirectoryBackupWarning", "ArchiveDirectoryBackupWarningTitle", MessageBoxStyle.Information, MessageBoxButtonStyle.YesNo, Nothing, "") <> MessageBoxButton.Yes Then
				Exit Sub
			End If
		End If

		Dim loopCount As Integer = 0
		Dim modCount As Integer = 100

		' Documents go in batches of at most 100 IDs, each in its own transaction; for example 250
		' IDs give batches of 100, 100 and 50.
		While loopCount < aci.RelatedItemIDRange.Length

			If modCount > aci.RelatedItemIDRange.Length - loopCount Then modCount = aci.RelatedItemIDRange.Length - loopCount
			Dim docIds(modCount - 1) As Long
			Array.Copy(aci.RelatedItemIDRange, loopCount, docIds, 0, modCount)

			Using dbs As OblaTec.BW2Browser.Database.DBScript = OblaTec.BW2Browser.Portal.CurrentInstance.CreateTransactionalDBScript()
				Dim para As New Specialized.NameValueCollection()

				para("DocumentIDs") = OblaTec.BW2Browser.TextConverter.Join(docIds, ",")
				para("UserID") = OblaTec.BW2Browser.Portal.CurrentInstance.User.ID
				para("Action") = "archive"

				OblaTec.BW2Browser.JobEngine.JobEngine.AddJobToDBScript(dbs, "ArchiveDocuments", System.Guid.NewGuid.ToString(), para, 0L, "")
				dbs.Execute()
			End Using
			loopCount += modCount
		End While
	End Sub
	''' <summary>
	''' Checkin document and release the lock
	''' </summary>
	<CallableAction(CallableActionMode.OpenForWrite)>
	Public Overridable Sub CheckIn() Implements OblaTec.BW2Browser.BusinessObjects.AttachmentItem.CheckIn
		' Only the lock holder on the locking machine can check in; PutFile(True) uploads the file
		' and releases the lock.
		If (CLng(Properties("Document_Lock_User_ID").Value) = Portal.User.ID AndAlso String.Equals(Properties("Document_Lock_Computer").ValueAsString, System.Environment.MachineName, StringComparison.InvariantCultureIgnoreCase)) Then
			If Not File.Exists(GetLocalCheckoutFileName()) Then
				Me.MsgBox("NoLocalDocumentAvailable", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
				Exit Sub
			End If
			Try
				PutFile(True)
			Catch ex As OblaTec.BW2Browser.BusinessObjects.BW2CancelledException
				' A cancelled upload sets the multi-action answer to Cancel, so the other items of
				' a batched action stop too.
				Me.ActionCallerInfo.MultiActionAnswer = MessageBoxButton.Cancel

				Me.Close()
			End Try
		Else
			If (CLng(Properties("Document_Lock_User_ID").Value) = Portal.User.ID) Then
				Me.MsgBox("LockedOnOtherMachine", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
			Else
				Dim Fields As IDictionary = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)

				Fields("UserName") = Portal.Cache.GetItemTextMedium(CLng(Properties("Document_Lock_User_ID").Value))
				Me.MsgBox("LockedByOtherUser", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Fields, "")
			End If
		End If

	End Sub

	<CallableAction(CallableActionMode.OpenForWrite)>
	Public Overridable Sub UndoCheckOut() Implements OblaTec.BW2Browser.BusinessObjects.AttachmentItem.UndoCheckOut
		' The empty branch is the normal case, lock held here, and runs straight on to the
		' confirmation below.
		If (CLng(Properties("Document_Lock_User_ID").Value) = Portal.User.ID AndAlso String.Equals(Properties("Document_Lock_Computer").ValueAsString, System.Environment.MachineName, StringComparison.InvariantCultureIgnoreCase)) Then
		Else
			If (CLng(Properties("Document_Lock_User_ID").Value) = Portal.User.ID) Then
				' The custom captions put Cancel on OK and UndoCheckout on Cancel, so the method
				' goes on only when the Cancel result, the UndoCheckout button, comes back.
				If (Me.MsgBox("LockedOnOtherMachine", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKCancel, Nothing, "Cancel;UndoCheckout") <> MessageBoxButton.Cancel) Then
					Exit Sub
				End If
			Else
				Dim Fields As IDictionary = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)

				Fields("UserName") = Portal.Cache.GetItemTextMedium(CLng(Properties("Document_Lock_User_ID").Value))
				If (Me.MsgBox("LockedByOtherUser", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKCancel, Fields, "Cancel;UndoCheckout") <> MessageBoxButton.Cancel) Then
					Exit Sub
				End If
			End If
		End If

		' A second confirmation is always asked, defaulting to Cancel, before the lock is dropped
		' and local changes are thrown away.
		Dim result As MessageBoxButton = Me.MsgBox("UndoCheckOutConfirmationQuestion", "Prime", MessageBoxStyle.Question, MessageBoxButtonStyle.OkCancel_DefaultCancel, Nothing, "")

		If (result = MessageBoxButton.OK) Then
			' The item is made writable so the lock fields can be cleared and saved even though
			' CheckOut set it read-only.
			SetReadWrite()
			Properties("Document_Lock_User_ID").Value = Nothing
			Properties("Document_Lock_Date").Value = Nothing
			Properties("Document_Lock_Computer").Value = ""
			Save()

			' Release the parent's busy mark set by IncrementCheckout once the lock is gone.
			DecrementCheckout()

			Try
				If File.Exists(GetLocalCheckoutFileName()) Then
					DeleteFile(GetLocalCheckoutFileName())
					If CStr(Properties("Document_WordAutomationConfigurationXML").Value) <> "" Then
						' The serial letter info file sits beside the document; swapping Name+Type
						' for "_docinfo.dat" turns "...\<guid>\Letter.docx" into
						' "...\<guid>\_docinfo.dat".
						Dim fullDocInfoPath = GetLocalCheckoutFileName().Replace(CStr(Properties("Document_Name").Value) & CStr(Properties("Document_Type").Value), m_SerialLetterName.Remove(0, 1))
						If File.Exists(fullDocInfoPath) Then DeleteFile(fullDocInfoPath)
					End If
					Directory.Delete(GetLocalCheckoutPath())
				End If
			Catch ex As Exception

			End Try
		End If
	End Sub

	<CallableAction(CallableActionMode.OpenForWrite)>
	Public Overridable Sub CheckInAndContinue() Implements OblaTec.BW2Browser.BusinessObjects.AttachmentItem.CheckInAndContinue
		' Uploads the checked-out file but keeps the lock, so editing can go on; a cancelled
		' upload closes the item.
		Try
			PutFile(False)
		Catch ex As OblaTec.BW2Browser.BusinessObjects.BW2CancelledException
			Me.Close()
		End Try
	End Sub

	<CallableAction(CallableActionMode.OpenForWrite)>
	Public Overridable Sub CopyDocument()
		WriteDocumentProtocol(DocumentActionType.Copy)
		' The document service makes the duplicate, and the new item is opened for the user.
		Dim docItemId = documentService.Value.CopyDocument(Me)
		Me.OpenItem(docItemId.Guid, BusinessItem.OpenStyle.Normal).Show()
	End Sub

	<CallableAction(CallableActionMode.SharedAction)>
	Public Shared Sub SendToEmailRecipient(aci As OblaTec.BW2Browser.BusinessObjects.ActionCallerInfo)
		Dim emailItem As BusinessItem = Nothing
		Try
			' Creates and saves an email first so its ID exists for the attachments, then attaches
			' a temporary copy of each selected document in one transaction and shows the email.
			emailItem = OblaTec.BW2Browser.Portal.CurrentInstance.CreateItem(OblaTec.BW2Browser.Portal.CurrentInstance.EmailBusinessObjectGUID, False)
			emailItem.Properties("Activity_AssignedTo_Personnel_ID").Value = OblaTec.BW2Browser.Portal.CurrentInstance.User.ID
			' Needs aci.RelatedItemIDRange to hold document IDs that open as FileDocument, or the
			' cast fails and the catch block deletes the email.
			emailItem.Save()
			Dim protocolLogService = Nortavex.ContainerFactory.GetItem(Of IDocumentProtocolLogService)(Nothing)
			Dim sb = New Global.System.Text.StringBuilder()

			Using dbs = OblaTec.BW2Browser.Portal.CurrentInstance.CreateDBScript()
				dbs.AddBeginTransaction()
				dbs.AddCommitAllTransactionsOnExecute()
				For Each documentId In aci.RelatedItemIDRange
					Using doc As FileDocument = CType(OblaTec.BW2Browser.Portal.CurrentInstance.OpenItem(documentId, BusinessItem.OpenStyle.Normal, Nothing), FileDocument)
						Dim protocolitem = New DocumentProtocol With {.DocumentId = doc.ID, .DocumentActionType = DocumentActionType.SendByEmail, .UserId = OblaTec.BW2Browser.Portal.CurrentInstance.User.ID, .IsAccountingSourceDocument = doc.IsAccountingSourceDocument, .IsAttachment = doc.IsAttachment}
						protocolLogService.SaveLog(protocolitem)
						Dim filePathCopy As String = doc.GetFileCopy()
						Try
							' The attachment is copied from the temporary file during the call, so
							' the Finally block can delete the file whether or not the call
							' succeeded.
							Nortavex.ContainerFactory.GetItem(Of IDocumentService)(Nothing).CreateAttachment(dbs, emailItem.ID, filePathCopy, 0L, Nothing, Nothing, False, Nothing)
						Finally
							If File.Exists(filePathCopy) Then
								File.SetAttributes(filePathCopy, FileAttributes.Normal)
								File.Delete(filePathCopy)
							End If
						End Try
					End Using
				Next

				dbs.Execute()
			End Using
			emailItem.Show()
		Catch ex As Exception
			OblaTec.BW2Browser.Portal.CurrentInstance.Trace.Log(ex, Nothing)
			' On any failure the half-built email is deleted so no empty email is left behind.
			emailItem?.Delete()
		End Try
	End Sub

	<CallableAction(CallableActionMode.None)>
	Public Sub UpdateThumbnail()
		' Only image extensions get a thumbnail; other types are left unchanged.
		If (ImageHelper.IsImageFileExtension(Me.Extension)) Then
			TrySetThumbnail(GetBytes())
		End If
	End Sub

	Private Sub TrySetThumbnail(b() As Byte)
		Try
			' The resize service scales the image to 150x100, keeping its format; any failure is
			' logged and the thumbnail stays as it was.
			Dim imageData = Nortavex.ContainerFactory.GetItem(Of IPictureResizingService)(Nothing).Resize(b, 150, 100, PictureResizingMode.ResizeToTarget, ImageFormatMode.KeepOriginalImageFormat)

			If (Not imageData Is Nothing) Then
				Properties("Document_ThumbnailData").Value = imageData
				' The hash is computed in SQL at save time: the server timestamp in style 121 has
				' its dashes, space, colons and dot removed and is cut to 16 characters, so each
				' thumbnail update gets a new value.
				Properties("Document_ThumbnailHash").Value = New ResolveSQLSubselect("DateText",
				"SELECT CONVERT(varchar(16),replace(replace(replace(replace( CONVERT(varchar,getdate(),121), '-',''),' ',''),':',''),'.','')) AS DateText")
			End If
		Catch ex As Exception
			Portal.Trace.Log(ex, "Failed to extract thumbnail")
		End Try
	End Sub

	''' <summary>
	''' Checks read rights for saved items, adds the transient attachment target property, and sets
	''' defaults for new items or locks name fields for attachments.
	''' </summary>
	Protected Overrides Sub OnCreate()
		If (Me.ID = 0) Then
			Properties("Document_Guid").ManagedValue = Me.GUID
		End If

		' API users and the current lock holder skip the check; everyone else must see the row
		' through the private-visibility SQL template.
		If (MustCheckSecurity() AndAlso Me.ID <> 0) Then
			Dim sqlFilter As String = "[{SQLTemplate.Documents.WhereHidePrivate}]"

			If (IsAttachment) Then
				sqlFilter = "[{SQLTemplate.Documents.WhereHideOnlyPrivate}]"
			End If
			' A missing row yields 0, so an item filtered out by the template is refused.
			If (CType(GetSQLValue(ReplaceSQL("SELECT Document_ID FROM terpDocuments WHERE Document_ID=" & Me.ID & " AND (" & sqlFilter & ")", True, Nothing, True)), Long) = 0) Then
				Throw New BW2SecurityException("No read permission")
			End If

		End If
		' The attachment target is added as an extra property before the base OnCreate, so
		' SetAttachedToID and OnSaveInternal can use it.
		Properties.Add("Document_AttachmentOf_Item_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tArrayOfLong, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
		MyBase.OnCreate()

		If (Me.ID = 0) Then
			TrySetDefaultValue("Activity_AssignedTo_Personnel_ID", Properties("Document_Personnel_ID"))
			Properties("Document_Creation_User_ID").Value = Portal.User.ID
			Try
				' A new active serial letter without configuration gets the registry default XML;
				' errors here are ignored.
				If (CLng(Properties("Document_SerialLetter_Status_Dimension_ID").Value) = SerialLetterStatus.ID.Activated AndAlso CStr(Properties("Document_WordAutomationConfigurationXML").Value) = "") Then
					Properties("Document_WordAutomationConfigurationXML").Value = Portal.RegistryEntry("1618e2a0-acb5-4526-8161-31d4c4ecdf4b")
				End If
			Catch
			End Try

		Else
			' An attachment's name, type and template flag cannot be edited once it is saved.
			If (Me.IsAttachment) Then
				Me.Properties("Document_IsTemplate").ReadOnly = True
				Me.Properties("Document_Name").ReadOnly = True
				Me.Properties("Document_Type").ReadOnly = True
			End If
		End If

		' A document locked by another user opens read-only.
		If (CLng(Properties("Document_Lock_User_ID").Value) <> 0 AndAlso CLng(Properties("Document_Lock_User_ID").Value) <> Portal.User.ID) Then
			Me.ReadOnly = True
		End If
	End Sub

	''' <summary>
	''' Adds the security toolbar, may forbid the dimension that OnPropertyChanged labels Public,
	''' and shows notes for recycled and archived documents.
	''' </summary>
	Protected Overrides Sub OnLayout()
		MyBase.OnLayout()

		' Security actions may be edited only while the item is not read-only.
		Call New SecurityManageController(Portal).AddSecuritySettingsActionsToToolbar(Host.Control("TGSecurity"), Menus, IsSecurityEditable)
		Try
			Properties("Document_WordAutomationConfigurationXML").ReadOnly = (CLng(Properties("Document_SerialLetter_Status_Dimension_ID").Value) = SerialLetterStatus.ID.Deactivated)
		Catch
		End Try

		' When the registry flag is set, a document still on that dimension is moved to another
		' one with a notice, and a validation rule stops it being chosen again.
		If CBool(Portal.RegistryEntry("526a8961-a6bf-4e3c-9995-62e7bf07e92d")) Then
			If CLng(Properties("Document_Private_Dimension_ID").Value) = Portal.GetItemIDbyGUID("48302ece-4264-4684-8d90-49e6558b5be6") Then
				Properties("Document_Private_Dimension_ID").ManagedValue = "02a9ff71-9dc4-429b-a899-a9bb69e2b77e"
				Host.AddHistoryEntry("Document_Private_Dimension_ID", GetCaptionByKey("PublicSecurityNotAllowedInformation"), "msgbox1", 0L, "", True, 0, 0L)
			End If
			Properties("Document_Private_Dimension_ID").UserValidationRuleSQL = "Dimension_ID <> " & Portal.GetItemIDbyGUID("48302ece-4264-4684-8d90-49e6558b5be6")
		End If


		' For recycled documents the delete reason and a "date, user" line are shown; each part is
		' left out when empty.
		If (CBool(Properties("Document_RecycleBin").Value)) Then
			Dim deletereason As String = CType(Properties("Document_RecycleBin_DeleteReason").Value, String)

			If (deletereason <> "") Then
				Host.AddHistoryEntry("DeleteReason", GetCaptionByKey("*Document_DeleteReason") & ": " & deletereason, "msgbox2", 0L, "", False, 0, 0L)
			End If

			Dim deletetext As String = ""
			Dim d As Date = CType(Properties("Document_RecycleBinDate").Value, Date)

			' A Date that was never set equals Nothing, so the date part is skipped.
			If (d <> Nothing) Then
				deletetext = Format(d, "Short Date")
			End If


			Dim reUserID As Long = CType(Properties("Document_RecycleBin_User_ID").Value, Long)
			If (reUserID <> 0) Then
				deletetext = deletetext & ", " & Portal.Cache.GetItemTextMedium(reUserID)
			End If

			If (deletetext <> "") Then
				Host.AddHistoryEntry("DeleteText", GetCaptionByKey("Deleted") & ": " & deletetext, "msgbox2", 0L, "", False, 0, 0L)
			End If
		End If

		If (Me.IsArchived) Then
			Host.AddHistoryEntry("DocumentArchivedInfo", GetCaptionByKey("ArchivedDocumentText"), "msgbox2", 0L, "", False, 0, 0L)
		End If
	End Sub

	''' <summary>
	''' Shows the security page only for custom security and, when the dimension becomes custom,
	''' seeds entries so the current user and linked projects keep access; errors in this part are
	''' swallowed.
	''' </summary>
	Protected Overrides Sub OnSyncUIState(sender As BusinessProperty)
		MyBase.OnSyncUIState(sender)

		Try
			If ((sender Is Nothing) OrElse (sender.Name = "Document_Private_Dimension_ID")) Then
				Try
					Host.Container("ContainerRelations").Pages.Item("pageSecurity").Visible = (Properties("Document_Private_Dimension_ID").ValueAsInt64 = Nortavex.Business.Constants.DocumentManagement.Dimensions.DocumentSecurityCustom.Id)
					' Seeding runs only for a real change to the custom dimension, not for the
					' full refresh with a null sender.
					If (sender IsNot Nothing AndAlso CLng(sender.Value) = Nortavex.Business.Constants.DocumentManagement.Dimensions.DocumentSecurityCustom.Id) Then
						Dim changes As Integer = 0
						Using dbs As OblaTec.BW2Browser.Database.DBScript = Portal.CreateDBScript()
						dbs.AddBeginTransaction()
						dbs.AddCommitAllTransactionsOnExecute()
						' The first query finds linked projects of the listed business objects
						' that have no entry yet; the second checks whether the current user
						' already has one.
						Dim t As Table() = Portal.GetTablesNoCacheUpdate(ReplaceSQL("SELECT DISTINCT Project_ID, Project_BOID FROM terpDocumentsLinks INNER JOIN terpProjects ON Project_ID=DocumentLink_Item_ID WHERE DocumentLink_Document_ID=" & ID & " AND Project_BOID IN ([{GetBusinessObjectMemberIDs(37fb636f-8d25-44f6-ac07-ca80c335963e)}]) " &
							" AND Project_ID NOT IN (SELECT ItemSecuritySetting_Item_ID FROM terpItemsSecuritySettings WHERE ItemSecuritySetting_Related_Item_ID=" & ID & ")", True, Nothing, False),
						ReplaceSQL("SELECT ItemSecuritySetting_Item_ID FROM terpItemsSecuritySettings WHERE ItemSecuritySetting_Related_Item_ID=" & Me.ID & " AND ItemSecuritySetting_Item_ID=[{CurrentUserID}]", True, Nothing, False))
						If (CLng(Properties("Document_Personnel_ID").Value) <> Portal.User.ID) Then
							' A non-owner with no entry gets one with write and delete rights, so
							' switching to custom does not shut out the user who made the change.
							If t(1) Is Nothing OrElse t(1).RowCount = 0 OrElse CLng(t(1).GetValue(0, 0)) = 0 Then
								changes += 1
								Dim data = CreateItem("7a5fe7cd-cbcc-4f81-b83a-47ecc2c21abc", False)
								data.Properties("ItemSecuritySetting_Related_Item_ID").Value = ID
								data.Properties("ItemSecuritySetting_Item_BOID").Value = Portal.User.BOID
								data.Properties("ItemSecuritySetting_Item_ID").Value = Portal.User.ID
								data.Properties("ItemSecuritySetting_Type_Dimension_ID").Value = "4c013c87-b007-4eab-80df-8aeb6a850260"
								data.Properties("ItemSecuritySetting_CanWrite").Value = True
								data.Properties("ItemSecuritySetting_CanDelete").Value = True
								data.SaveAndCloseToDBScript(dbs, False)
							End If
						End If
						If t(0) IsNot Nothing Then
							' Each linked project without an entry gets one with no write and no
							' delete rights.
							For I As Int32 = 0 To t(0).RowCount - 1
								changes += 1
								Dim data = CreateItem("7a5fe7cd-cbcc-4f81-b83a-47ecc2c21abc", False)
								data.Properties("ItemSecuritySetting_Related_Item_ID").Value = ID
								data.Properties("ItemSecuritySetting_Item_BOID").Value = CLng(t(0).GetValue(I, 1))
								data.Properties("ItemSecuritySetting_Item_ID").Value = CLng(t(0).GetValue(I, 0))
								data.Properties("ItemSecuritySetting_Type_Dimension_ID").Value = "c7de28a0-c4f1-4e80-8b91-a64df4cb228f"
								data.Properties("ItemSecuritySetting_CanWrite").Value = False
								data.Properties("ItemSecuritySetting_CanDelete").Value = False
								data.SaveAndCloseToDBScript(dbs, False)
							Next
						End If
						' The script runs only when at least one entry was added.
						If changes > 0 Then dbs.Execute()
						End Using
					End If
				Catch
				End Try
			End If
		Catch
		End Try
		Try
			Host.Page("ContainerKeyData", "PagePreviousVersions").Visible = Not Me.IsArchived
			Host.Control("InputControlVersion").Enabled = True
		Catch ex As Exception

		End Try

		' Attachment security cannot be changed here; for linked documents only admins may change
		' it when they are not the owner.
		If Me.IsAttachment Then
			Host.Control("TGSecurity").Enabled = False
			Properties("Document_Private_Dimension_ID").FindControl().Enabled = False
		Else
			If (CLng(Properties("Document_Personnel_ID").Value) <> Portal.User.ID) Then
				Host.Control("TGSecurity").Enabled = Portal.User.IsAdmin
				Properties("Document_Private_Dimension_ID").FindControl().Enabled = Portal.User.IsAdmin
			End If
		End If

		' Name and type lock while the document is checked out or archived, so the local file name
		' stays in step with the stored name.
		If ((sender Is Nothing) OrElse (sender.Name = "Document_Lock_User_ID")) Then
			Properties("Document_Name").ReadOnly = (Not Properties("Document_Lock_User_ID").IsEmpty OrElse Me.IsArchived)
			Properties("Document_Type").ReadOnly = (Not Properties("Document_Lock_User_ID").IsEmpty OrElse Me.IsArchived)
			Properties("Document_Archive").ReadOnly = False
			Properties("Document_Subject").ReadOnly = False
			Properties("Document_Versions_AutoSave").ReadOnly = Me.IsArchived
		End If
	End Sub

	''' <summary>
	''' Refreshes the delete tooltip in the security toolbar and disables version deletion for users
	''' who are not the owner.
	''' </summary>
	Protected Overrides Sub OnControlEvent(sender As OblaTec.BW2Browser.Forms.Control, e As OblaTec.BW2Browser.Forms.ControlEventArg)

		If (sender.Name = "TGSecurity") Then
			Try
				If (e.Name = "MenuItemsRefreshed") Then
					'the menu just added to the toolbar may have old display value, the MenuItemsRefreshed event is designed to refresh those values
					sender.MenuItem.Item("DeleteItem").CurrentToolTipText = GetCaptionByKey("DeleteSecurityItem")
				End If
			Catch
			End Try
		End If

		If (TypeOf e Is OblaTec.BW2Browser.Controls.TreeGrid.QueryMenuItemEnabled) Then
			Dim qe As OblaTec.BW2Browser.Controls.TreeGrid.QueryMenuItemEnabled = CType(e, OblaTec.BW2Browser.Controls.TreeGrid.QueryMenuItemEnabled)

			' Returning False with Handled set hides DeleteItem in the versions grid for
			' non-owners.
			If (sender.Name = "TGVersions" AndAlso qe.Key = "DeleteItem") Then
				If (Me.Owner <> Portal.User.ID) Then
					'menu item DeleteItem is placed in context menu and toolbar in pagePreviousVersions
					qe.Return = False
					qe.Handled = True
				End If
			End If
		End If

		MyBase.OnControlEvent(sender, e)
	End Sub

	''' <summary>
	''' For a duplicate, copies the stored file to the new GUID and resets recycle bin data and
	''' revision, so the copy starts as a fresh, active document.
	''' </summary>
	Protected Overrides Sub OnCopy(FromItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem)
		If (Not Me.SuppressSubRequests) Then

			' With sub-requests suppressed the file blob is not copied; the caller must handle the
			' file.
			Portal.FileServer.CopyDBFile(FromItem.GUID, Me.GUID, Me.IsAttachment, Nothing)
		End If

		' Document_Guid must follow the new item's GUID, because the file server stores blobs by
		' that GUID.
		Properties("Document_Guid").ManagedValue = Me.GUID
		Properties("Document_RecycleBin").Value = False
		Properties("Document_RecycleBinDate").Value = Nothing
		Properties("Document_RecycleBin_User_ID").Value = Nothing
		Properties("Document_Revision").Value = ""

		MyBase.OnCopy(FromItem)
	End Sub

	''' <summary>
	''' Name and type are cleaned as file names, since DisplayFilename joins them into local paths.
	''' </summary>
	Protected Overrides Sub OnPropertyValidate(sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
		If (sender.Name = "Document_Name" OrElse sender.Name = "Document_Type") Then
			NewValue = Common.StringFunctions.CleanFilename(CStr(NewValue))
		ElseIf (sender.Name = "Document_Type") Then
			NewValue = Common.StringFunctions.CleanFilename(CStr(NewValue))

		End If
		MyBase.OnPropertyValidate(sender, NewValue, cancel)
	End Sub

	''' <summary>
	''' Overridable rule for OnCreate; returns False for API users and for the user holding the
	''' lock, so they open the item without the read check.
	''' </summary>
	Protected Overridable Function MustCheckSecurity() As Boolean
		If (Portal.User.IsAPIUser) Then
			Return False
		End If

		If (CLng(Properties("Document_Lock_User_ID").Value) = Portal.User.ID) Then
			Return False
		End If

		Return True
	End Function


	''' <summary>
	''' Adds to the save script: modification stamps, lock events, the link row and count update for
	''' new attachments, and update events for linked items when security changes.
	''' </summary>
	Protected Overrides Sub OnSaveInternal(dbs As OblaTec.BW2Browser.Database.DBScript, propertyResolver As System.Collections.Hashtable)
		If m_Modified AndAlso Me.ID <> 0 Then
			dbs.AddSQL("UPDATE terpDocuments SET Document_Modification_User_ID=" & Portal.User.ID & ", Document_Modification_Date=getdate() WHERE Document_ID=" & Me.ID)
		End If

		' Lock changes are announced so other clients refresh their lock state.
		If (Me.ID <> 0 AndAlso Properties("Document_Lock_User_ID").HasChanged) Then
			Me.PostServerEvent(dbs, ServerEventEnum.LockEvent, Long.MaxValue, Long.MaxValue, "")
		End If

		If (Portal.User.IsAPIUser) Then
			Portal.Trace.Log("Attachment: " & Me.DisplayFilename & " user=" & Me.Properties("Document_Personnel_ID").DisplayValue("", ""), Me)
		End If

		If (Me.ID = 0) Then
			Dim AttachedTo As Object = Me.Properties("Document_AttachmentOf_Item_ID").Value

			' A ResolveID target is a parent created in the same script, whose ID is only known
			' when the script runs; a plain non-zero ID is an existing item.
			If (TypeOf AttachedTo Is ResolveID OrElse CLng(AttachedTo) <> 0) Then
				Dim documentLinkItem As BusinessItem
				Dim DocumentLinkBOGuid As String

				If (Me.IsAttachment) Then
					DocumentLinkBOGuid = "53bf03eb-dd5b-4550-8297-8f9531c3a280"
				Else
					DocumentLinkBOGuid = "f5ce0de0-7980-4e72-9316-c838aae2f5a0"
				End If

				' Attachments and linked documents use different link business objects; the new
				' document's ID is filled in through a ResolveID at run time.
				documentLinkItem = CreateItem(DocumentLinkBOGuid, True)
				documentLinkItem.Properties("DocumentLink_Item_ID").Value = AttachedTo
				documentLinkItem.Properties("DocumentLink_Document_ID").Value = New ResolveID(Me.UniqueId)
				documentLinkItem.SaveAndCloseToDBScript(dbs, False)

				' The parent count is only updated for an existing parent, because
				' UpdateParentAttachmentCount needs a real ID to look up its business object.
				If (Not TypeOf AttachedTo Is ResolveID) Then
					Me.UpdateParentAttachmentCount(CLng(AttachedTo), dbs)
				End If

				' The resolver entry for the attachment target is replaced by a null constant once
				' the link row carries the target.
				propertyResolver.Item("Document_AttachmentOf_Item_ID") = New ResolveConstant(Nothing)

				' The accounting source record goes into the same script, so it commits together
				' with the document.
				If (m_SourceDocumentItem IsNot Nothing) Then
					AccountingSourceDocument.CreateAccountingSourceDocument(Me, m_SourceDocumentItem).SaveAndCloseToDBScript(dbs, False)
				End If
			End If
			' A pending file name is uploaded through a temporary copy, its hash is stored via the
			' resolved ID, and the temporary copy is deleted even if the upload fails.
			If m_filenameToAdd <> "" Then
				Dim nguid As String = System.Guid.NewGuid.ToString()
				Dim sourceFilename As String = m_filenameToAdd
				Dim nguidFilename As String = GetLocalTempFileName(nguid)

				FileTools.AssertPathExists(nguidFilename, True)
				File.Copy(sourceFilename, nguidFilename)
				If (File.Exists(nguidFilename)) Then
					File.SetAttributes(nguidFilename, File.GetAttributes(nguidFilename) And Not (FileAttributes.ReadOnly))
				End If

				Try
					LongTermAction("PutFile", String.Empty, nguidFilename)
					dbs.AddSQL("UPDATE terpDocuments SET Document_Hashcode=@1 WHERE Document_ID=" & Me.ResolvedID(dbs), New Object() {DocumentAttachmentManager.GetDocumentHashCode(nguidFilename)})
				Finally
					Try
						File.SetAttributes(nguidFilename, FileAttributes.Normal)
						File.Delete(nguidFilename)
					Catch
					End Try
				End Try
				m_filenameToAdd = ""
			End If
		End If

		' A changed security dimension raises an update event for every linked item, so their
		' views of this document refresh.
		If (Me.ID <> 0 AndAlso Properties("Document_Private_Dimension_ID").HasChanged) Then
			Dim t As Table = GetTable("SELECT DocumentLink_Item_ID, Item_BOID FROM terpDocumentsLinks, tbw2Items WHERE Item_ID=DocumentLink_Item_ID AND DocumentLink_Document_ID=" & ID)

			For loopCount As Integer = 0 To t.RowCount - 1
				Portal.PostServerEvent(dbs, ServerEventEnum.UpdateEvent, CLng(t.GetValue(loopCount, 0)), CLng(t.GetValue(loopCount, 1)), Long.MaxValue, Long.MaxValue, "", "")
			Next
		End If
	End Sub

	''' <summary>
	''' Queues the security entries and the accounting source lookup into the open script under keys
	''' built from the item ID; OnAfterOpen reads them back by the same keys.
	''' </summary>
	Public Shared Sub OnOpenItemInternal(ItemID As Long, boi As OblaTec.BW2Browser.Infos.BusinessObjectInfo, dbs As OblaTec.BW2Browser.Database.DBScript)
		dbs.AddSelect(ItemID & "_ItemSecurity", boi.Portal.Application.StartItem.ReplaceSQL("SELECT * FROM terpItemsSecuritySettings WHERE ([{SQLTemplate.Documents.WhereItemSecurity}]) AND ItemSecuritySetting_Related_Item_ID=" & ItemID, False, Nothing, False))
		dbs.AddSelect(ItemID & "_IsSourceDocument", "SELECT AccountingSourceDocument_ID FROM terpAccountingSourceDocuments WHERE AccountingSourceDocument_Document_ID = " & ItemID)
		ReflectionInfo.InvokeBaseClass()
	End Sub

	''' <summary>
	''' Works out the permission flags in order: base rights from the security table, then owner,
	''' lock, public and admin grants, then the accounting source restriction.
	''' </summary>
	Protected Overrides Sub OnAfterOpen(rs As OblaTec.BW2Browser.Database.ResultSet)
		Me.m_wc.Portal = Portal
		' SetSecurityTable needs Portal set first, because it reads the current user.
		m_wc.SetSecurityTable(rs.GetTable(ID & "_ItemSecurity"))

		' Owner, lock holder, public dimension or admin each grant read access, whatever the
		' security table says.
		If ((Me.Owner = Portal.User.ID) OrElse (CLng(Me.Properties("Document_Lock_User_ID").Value) = Me.Portal.User.ID) OrElse (CLng(Me.Properties("Document_Private_Dimension_ID").Value) = Me.Portal.GetItemIDbyGUID("48302ece-4264-4684-8d90-49e6558b5be6")) OrElse Portal.User.IsAdmin) Then
			m_wc.CanRead = True
		End If

		If ((Me.Owner = Portal.User.ID) OrElse (Me.Properties("Document_Lock_User_ID").ValueAsInt64 = Me.Portal.User.ID) OrElse (CLng(Me.Properties("Document_Private_Dimension_ID").Value) = Me.Portal.GetItemIDbyGUID("48302ece-4264-4684-8d90-49e6558b5be6") AndAlso Nortavex.Business.Constants.DocumentManagement.Registry.EverybodyCanEditPublicDocuments.Value) OrElse Me.Portal.User.IsAdmin) Then
			m_wc.CanWrite = True
			m_wc.CanChangeProperties = True
		End If

		If ((Me.Owner = Me.Portal.User.ID) OrElse (CLng(Me.Properties("Document_Private_Dimension_ID").Value) = Me.Portal.GetItemIDbyGUID("48302ece-4264-4684-8d90-49e6558b5be6") AndAlso Me.Portal.RegistryEntryBoolean("f8b8f44c-12be-41a7-8f90-66f676554fd2") OrElse Portal.User.IsAdmin)) Then
			m_wc.CanDelete = True
		End If

		' Without property rights the whole item turns read-only.
		If Not m_wc.CanChangeProperties Then
			Me.ReadOnly = True
		End If

		Dim tIsAccountingDocument As Table = rs.GetTable(ID & "_IsSourceDocument")
		' Any accounting source row withdraws write and delete rights that were granted above, so
		' such documents can never change.
		If tIsAccountingDocument IsNot Nothing AndAlso tIsAccountingDocument.RowCount > 0 Then
			m_wc.CanWrite = False
			m_wc.CanDelete = False
			m_IsAccountingSourceDocument = True
		End If

		MyBase.OnAfterOpen(rs)
	End Sub

	''' <summary>
	''' Keeps dependent fields in step: clears lock details, marks templates, fixes the attachment
	''' flag, and drives serial letter data and configuration from the status.
	''' </summary>
	Protected Overrides Sub OnPropertyChanged(sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, OldValue As Object)

		' With m_IgnorePropertyChange set, even the base class is not told about the change.
		If Not m_IgnorePropertyChange Then

			Select Case sender.Name
				Case "Document_Lock_User_ID"


					If (sender.IsEmpty) Then
						Me.Properties("Document_Lock_Date").Value = Nothing
						Me.Properties("Document_Lock_Computer").Value = ""
					End If

				Case "Document_Type"
					' The type is wrapped in semicolons so only whole entries match: ".dot"
					' becomes ";.dot;" and matches, while ".docx" becomes ";.docx;" and does not.
					Dim s1 As String = ";.xlt;.dot;"
					Dim s2 As String = ";" & CStr(sender.Value) & ";"

					If (s1.IndexOf(s2, StringComparison.InvariantCultureIgnoreCase) >= 0) Then
						Me.Properties("Document_IsTemplate").Value = True
					End If
				Case "Document_AttachmentOf_Item_ID"
					' The attachment target is fixed once the item is saved; only clearing it is
					' allowed then.
					If (ID <> 0 AndAlso sender.IsEmpty = False) Then
						Throw New OblaTec.BW2Global.BW2SecurityException("Can't change attachmentOf property after save.")
					End If

					Me.Properties("Document_IsAttachment").Value = Not sender.IsEmpty

				Case "Document_IsAttachment"
					' Attachments are forced to the dimension labelled Public and locked there;
					' clearing the flag unlocks the field but keeps its value.
					If (CBool(sender.Value)) Then
						Properties("Document_Private_Dimension_ID").ManagedValue = "48302ece-4264-4684-8d90-49e6558b5be6" 'Public
						Properties("Document_Private_Dimension_ID").ReadOnly = True
					Else
						Properties("Document_Private_Dimension_ID").ReadOnly = False
					End If
				' Activated clears stored data and fills in default configuration, Detached
				' rebuilds the data from the local file, Deactivated clears the data and locks the
				' configuration.
				Case "Document_SerialLetter_Status_Dimension_ID"
					m_SerialLetterStatusChanged = True
					Dim newStatusId As Long = CLng(sender.Value)
					If newStatusId = SerialLetterStatus.ID.Activated Then
						Properties("Document_SerialLetter_Data").Value = Nothing
						Dim wordAutoMationProp = Properties("Document_WordAutomationConfigurationXML")
						wordAutoMationProp.ReadOnly = False
						If CStr(wordAutoMationProp.Value) = "" Then
							Properties("Document_WordAutomationConfigurationXML").Value = Portal.RegistryEntry("1618e2a0-acb5-4526-8161-31d4c4ecdf4b")
						End If
					ElseIf newStatusId = SerialLetterStatus.ID.Detached Then
						RefreshSerialLetterDataInternal()
						Properties("Document_WordAutomationConfigurationXML").ReadOnly = False
					ElseIf newStatusId = SerialLetterStatus.ID.Deactivated Then
						Properties("Document_SerialLetter_Data").Value = Nothing
						Properties("Document_WordAutomationConfigurationXML").ReadOnly = True
					End If
			End Select

			MyBase.OnPropertyChanged(sender, OldValue)
		End If
	End Sub

	''' <summary>
	''' Extends the delete script: posts events, updates the parent count, checks delete rights,
	''' then moves the document to the recycle bin or deletes it for good.
	''' </summary>
	Public Shared Sub OnDeleteItem(ItemID As Long, BOI As OblaTec.BW2Browser.Infos.BusinessObjectInfo, DeleteInfo As OblaTec.BW2Browser.DeleteInfo)
		' When the document has a project account, a delete event is posted for its
		' Document_Item_ID; the AddIf block makes this happen only if the select returns a row.
		DeleteInfo.AdditionalDBScript.AddSelect("HCE", "SELECT Document_Item_ID FROM terpDocuments WHERE Document_ID=" & ItemID & " AND Document_ProjectAccount_ID IS NOT NULL")
		DeleteInfo.AdditionalDBScript.AddIf(DBCondition.NonEmpty, "HCE")

		BOI.Portal.PostServerEvent(DeleteInfo.AdditionalDBScript, ServerEventEnum.DeleteEvent, "[{ResultSet.HCE.Document_Item_ID}]", "", Long.MaxValue, Long.MaxValue, "", "")
		DeleteInfo.AdditionalDBScript.AddEndIf()

		' The parent information comes from DeleteInfo custom items under the key
		' "Attachment(<ID>)"; a zero parent ID skips the count update.
		If CLng(DeleteInfo.CustomItem("Attachment(" & ItemID & ").Parent_Item_ID")) <> 0 Then
			Dim parentItemId = CLng(DeleteInfo.CustomItem("Attachment(" & ItemID & ").Parent_Item_ID"))
			Dim parentBoid = CLng(DeleteInfo.CustomItem("Attachment(" & ItemID & ").Parent_Item_BOID"))
			AttachmentManagerBase.OnDeleteParentItemUpdateAttachmentCount(DeleteInfo.Portal, DeleteInfo.AdditionalDBScript, parentItemId, parentBoid)
		End If

		' Both queries run together: the first reads the document state, and the second returns
		' the row only if the delete security template allows it.
		Dim sql() As String
		sql = {
		  "SELECT Document_ID, Document_Lock_User_ID, Document_Name, Document_Type, Document_Guid, Document_RecycleBin, Document_Personnel_ID, Document_IsAttachment, Document_IsArchived FROM terpDocuments WHERE Document_ID=" & ItemID,
		   DeleteInfo.Portal.Application.StartItem.ReplaceSQL("SELECT Document_ID FROM terpDocuments WHERE Document_ID=" & ItemID & " AND ([{SQLTemplate.Documents.SecurityDelete}])", True, Nothing, False)}
		Dim t() As Table = DeleteInfo.Portal.GetTablesNoCacheUpdate(sql)

		If (t Is Nothing OrElse t.Length = 0) Then
			Throw New OblaTec.BW2Global.BW2IOException("Requesting delete permissions")
		End If

		' API users skip the delete permission check.
		If Not BOI.Portal.User.IsAPIUser AndAlso t(1).RowCount = 0 Then
			Throw New OblaTec.BW2Global.BW2SecurityException("no delete permission")
		End If

		Dim origTable As Table = t(0)

		' A locked document gets a lock event so other clients see the lock go away.
		If (ItemID <> 0 AndAlso CLng(origTable.GetValue("Document_Lock_User_ID")) <> 0) Then
			DeleteInfo.Portal.PostServerEvent(DeleteInfo.AdditionalDBScript, ServerEventEnum.LockEvent, ItemID, BOI.ID, DeleteInfo.Portal.User.ID, Long.MaxValue, "", "")
		End If

		Dim IsAttachment As Boolean = CBool(t(0).GetValue(0, "Document_IsAttachment"))

		' A linked document that is not yet in the recycle bin is only flagged, with its lock
		' cleared, and the real delete is deferred; attachments, recycled documents and hard
		' deletes take the final path.
		If Not CBool(t(0).GetValue(0, "Document_RecycleBin")) AndAlso Not IsAttachment AndAlso Not DeleteInfo.HardDelete Then
			DeleteInfo.AddSQL("UPDATE terpDocuments SET Document_RecycleBin=1,Document_RecycleBinDate=getdate(),Document_RecycleBin_User_ID=" & BOI.Portal.User.ID & ",Document_Lock_User_ID=NULL,Document_Lock_Computer=NULL,Document_Lock_Date=NULL WHERE Document_ID=" & ItemID)
			'Add mutation
			DeleteInfo.AdditionalDBScript.AddWriteMutation(CStr(ItemID), BOI.ID)
			DeleteInfo.Portal.PostServerEvent(DeleteInfo.AdditionalDBScript, ServerEventEnum.UpdateEvent, ItemID, BOI.ID, DeleteInfo.Portal.User.ID, Long.MaxValue, "", "")
			DeleteInfo.DeleteLater(ItemID, BOI.ID)
		Else
			If CBool(origTable.GetValue("Document_IsArchived")) Then
				Dim parameters = New Specialized.NameValueCollection()
				parameters("ItemGuid") = DeleteInfo.Portal.GetItemGUIDbyID(ItemID)
				parameters("Action") = "delete"

				OblaTec.BW2Browser.JobEngine.JobEngine.AddJobToDBScript(DeleteInfo.AdditionalDBScript, "ArchiveDocuments", System.Guid.NewGuid.ToString(), parameters, 0L, "")
			End If
			' The file blob is removed only after the database delete has run, and the handler
			' unregisters itself so it runs once.
			Dim afterDeleteHandler As OblaTec.BW2Browser.DeleteInfo.AfterDeletePerformedEventHandler = Nothing
			afterDeleteHandler = Sub(di As OblaTec.BW2Browser.DeleteInfo)
									 di.Portal.FileServer.DeleteDBFile(origTable.GetValueAsString(0, "Document_Guid"), Nothing)
									 RemoveHandler di.AfterDeletePerformed, afterDeleteHandler
								 End Sub
			AddHandler DeleteInfo.AfterDeletePerformed, afterDeleteHandler
		End If
	End Sub

	''' <summary>
	''' Builds the bulk property-change menu by ownership and keeps "editdocument" only when the
	''' document is unlocked or locked by the current user.
	''' </summary>
	Public Shared Sub OnAddActionsMenu(sharedactions As OblaTec.BW2Browser.BusinessObjects.SharedActions, ItemID As Long, boi As OblaTec.BW2Browser.Infos.BusinessObjectInfo)
		If (sharedactions.MenuItem.KeyExists("propertychange")) Then
			Dim mi As OblaTec.BW2Browser.Tools.MenuItem = sharedactions.MenuItem.Item("propertychange")

			If (ItemID <> 0 AndAlso Not CBool(sharedactions.GetValueFromSource(ItemID, "Document_IsAttachment"))) Then
				' Owners and admins may also reassign Document_Personnel_ID; the blank infos act
				' as menu separators.
				If (CLng(sharedactions.GetValueFromSource(ItemID, "Document_Personnel_ID")) = boi.Portal.User.ID OrElse boi.Portal.User.IsAdmin) Then
					Dim PropertyChangeInfos() As OblaTec.BW2Browser.Tools.PropertyChangeActionInfo =
					  {
						New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Document_Personnel_ID", OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache, False),
						New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo(),
						New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Document_Priority_Dimension_ID", OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadActiveDimension, False),
						New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Document_Flag_Dimension_ID", OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadActiveDimension, False),
						New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo(),
						New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Document_Archive", OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.None, False)}
					sharedactions.AddPropertyChangeActions(mi, ItemID, boi, PropertyChangeInfos)
				Else
					Dim PropertyChangeInfos() As OblaTec.BW2Browser.Tools.PropertyChangeActionInfo =
					  {
						New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Document_Priority_Dimension_ID", OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadActiveDimension, False),
						New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Document_Flag_Dimension_ID", OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadActiveDimension, False),
						New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo(),
						New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Document_Archive", OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.None, False)}
					sharedactions.AddPropertyChangeActions(mi, ItemID, boi, PropertyChangeInfos)
				End If
			End If

		End If

		' The edit check needs both values in the source; otherwise the menu is left unchanged.
		Dim propertyAfterLayoutExists As Boolean = sharedactions.ExistsInSource(ItemID, "Document_IsAttachment") AndAlso sharedactions.ExistsInSource(ItemID, "Document_Lock_User_ID")
		If (propertyAfterLayoutExists) Then
			Dim documentIsAttachment As Boolean = CBool(sharedactions.GetValueFromSource(ItemID, "Document_IsAttachment"))
			Dim lockerUserId As Long = CLng(sharedactions.GetValueFromSource(ItemID, "Document_Lock_User_ID"))
			Dim editAction = sharedactions.MenuItem.FindMenuItem("editdocument")
			If editAction IsNot Nothing Then
				If (documentIsAttachment) Then
					If (lockerUserId = OblaTec.BW2Browser.Portal.CurrentInstance.User.ID OrElse lockerUserId = 0) Then
						editAction.Enabled = True
					Else
						editAction.Enabled = False
					End If
				Else
					editAction.Enabled = (lockerUserId = OblaTec.BW2Browser.Portal.CurrentInstance.User.ID OrElse lockerUserId = 0)
				End If
				If editAction.Enabled = False Then
					editAction.Remove()
				End If
			End If
		End If

		DocumentBase.DocumentWorkflowStatus.AddActionsMenu(sharedactions, ItemID, boi)
	End Sub

	''' <summary>
	''' The recycle bin restore runs the workflow action "R" inside its own transaction.
	''' </summary>
	Protected Overrides Sub OnActionInvoke(ActionMenuItem As OblaTec.BW2Browser.BusinessObjects.SharedActions.ActionMenuItem)
		MyBase.OnActionInvoke(ActionMenuItem)

		If (ActionMenuItem.Key = "RestoreFromRecycleBin") Then
			Using dbs As OblaTec.BW2Browser.Database.DBScript = Me.Portal.CreateDBScript()
			dbs.AddBeginTransaction()
			dbs.AddCommitAllTransactionsOnExecute()

			DocumentWorkflowStatus.ExecuteAction("R", Me, dbs, Nothing)

			dbs.Execute()
			End Using
		End If
	End Sub


#Region "Versioning"
	Public Shared Function IncrementVersion(vers As String, Optional digit As Integer = 4, Optional maxdigit As Integer = 4) As String
		If (vers = "") Then vers = "0"
		If (digit > maxdigit) Then digit = maxdigit
		Dim parts() As String = Split(vers, ".")

		' The parts are cut or padded to maxdigit and empty parts become "0", so "" with (1, 1)
		' becomes "0" and then "1".
		If (parts.Length <> maxdigit) Then
			ReDim Preserve parts(maxdigit - 1)

			For loop1 As Integer = 0 To maxdigit - 1
				If (parts(loop1) = "") Then parts(loop1) = "0"
			Next
		End If
		' A digit outside 1..maxdigit leaves the padded string unchanged; a non-numeric part
		' throws when CInt converts it.
		If (digit >= 1 AndAlso digit <= parts.Length) Then
			For loopx As Integer = digit To parts.GetUpperBound(0)
				parts(loopx) = "0"
			Next
			parts(digit - 1) = CStr(CInt(parts(digit - 1)) + 1)

			vers = Join(parts, ".")
		End If

		Return vers
	End Function
#End Region

	''' <summary>
	''' Opens or edits the document depending on rights, lock state and the registry setting;
	''' blocked serial letters and archived documents stop first.
	''' </summary>
	Public Overrides Sub InvokeDefaultAction()
		If (IsSerialLetter() AndAlso IsSerialLetterDocumentOpened()) Then
			Me.MsgBox("PromptOnlyOpenSingleSerialLetter", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
			Exit Sub
		End If
		If (Me.IsArchived) Then
			Throw New Nortavex.LocalizableException("ArchivedDocumentText", "The document is archived. Restoration is possible by executing the action")

		End If
		' With the registry flag off, checked-out and read-only documents open a copy without
		' asking, and editable ones are never checked out here.
		Dim openDocumentBeforeEdit As Boolean = Portal.RegistryEntryBoolean("2224766b-3403-4aff-a439-b8ce59864dc9")
		Dim showMsg As Boolean = True

		If Me.IsAttachment Then
			' Attachments are stored without textcontent. This caused some funny effects.
			' Therefor we can not avoid that the document is openened
			showMsg = False
		End If

		' Read-only rights open a copy without asking.
		If (m_wc.CanWrite = False AndAlso m_wc.CanRead = True) Then
			Me.OpenDocumentCopy()
		ElseIf (Me.IsCheckedOutHere) Then
			EditDocument()
		ElseIf (showMsg AndAlso IsCheckedOutOther) Then
			If (openDocumentBeforeEdit = False OrElse Me.MsgBox("DocumentCheckedOutOpenReadOnly", "Prime", MessageBoxStyle.Question, MessageBoxButtonStyle.YesNo, Nothing, "") <> MessageBoxButton.No) Then
				OpenDocumentCopy()
			End If
		ElseIf (showMsg AndAlso [ReadOnly]) Then
			If (openDocumentBeforeEdit = False OrElse Me.MsgBox("DocumentOpenReadOnly", "Prime", MessageBoxStyle.Question, MessageBoxButtonStyle.YesNo, Nothing, "") <> MessageBoxButton.No) Then
				OpenDocumentCopy()
			End If
		ElseIf (openDocumentBeforeEdit) Then
			' Attachments, types excluded by CanEditFiletype, and the case where the registry flag
			' is off open a read-only copy instead of being checked out.
			If showMsg AndAlso CanEditFiletype() Then
				EditDocument()
				Exit Sub
			End If
			OpenDocumentCopy()
		Else
			OpenDocumentCopy()
		End If
	End Sub

	''' <summary>
	''' Returns False when the extension appears in the registry list of non-editable types; an
	''' empty extension counts as editable.
	''' </summary>
	Protected Function CanEditFiletype() As Boolean
		Dim filetype = Replace(Replace(Extension, ".", ""), " ", "")
		If filetype = "" Then Return True
		Dim pattern = Portal.RegistryEntry("aaf5a623-72cd-4a3a-8fa8-13cfe29a6cf3")


		' The list is normalised by removing spaces and dots and turning commas and line breaks
		' into ';', then wrapped in ';'; for example ".pdf, .txt" becomes ";pdf;txt;", and ".PDF"
		' matches it.
		pattern = ";" & Replace(Replace(Replace(Replace(Replace(pattern, " ", ""), ".", ""), ",", ";"), vbCrLf, ";"), vbLf, ";") & ";"
		Return (pattern.IndexOf(";" & filetype & ";", StringComparison.InvariantCultureIgnoreCase) < 0)

	End Function

	Public Sub SetAttachedToID(id As Long) Implements OblaTec.BW2Browser.BusinessObjects.AttachmentItem.SetAttachedToID
		Me.Properties("Document_AttachmentOf_Item_ID").Value = id
	End Sub
	Public Sub SetAttachedToID(id As ResolveID) Implements OblaTec.BW2Browser.BusinessObjects.AttachmentItem.SetAttachedToID
		Me.Properties("Document_AttachmentOf_Item_ID").Value = id
	End Sub

	''' <summary>
	''' A target that is still a ResolveID reads as 0, since its real ID exists only after the save
	''' script runs.
	''' </summary>
	Protected ReadOnly Property AttachedToID As Int64
		Get
			If TypeOf Me.Properties("Document_AttachmentOf_Item_ID").Value Is ResolveID Then Return 0
			Return CType(Me.Properties("Document_AttachmentOf_Item_ID").Value, Long)
		End Get
	End Property

	''' <summary>
	''' Only parents that implement IAttachmentAccountingSourceDocument are kept; any other parent
	''' sets the field to Nothing.
	''' </summary>
	Public Sub SetAttachmentParent(sourceItem As IAttachmentParent) Implements OblaTec.BW2Browser.BusinessObjects.AttachmentItem.SetAttachmentParent
		Me.m_SourceDocumentItem = TryCast(sourceItem, IAttachmentAccountingSourceDocument)
	End Sub

#Region "Attachment Implementation"
	Public Overridable ReadOnly Property BusinessItem() As OblaTec.BW2Browser.BusinessObjects.BusinessItem Implements OblaTec.BW2Browser.BusinessObjects.AttachmentItem.BusinessItem
		Get
			Return Me
		End Get
	End Property

	Public ReadOnly Property IsLinkedDocument As Boolean Implements OblaTec.BW2Browser.BusinessObjects.AttachmentItem.IsLinkedDocument
		Get
			Return Not Me.IsAttachment
		End Get
	End Property

	''' <summary>
	''' Without a stored hash the item GUID is returned, and that value is what GetFile and
	''' GetFileFromCopy compare with the hashes of local files.
	''' </summary>
	Public Overridable Property DocumentHash() As String Implements OblaTec.BW2Browser.BusinessObjects.AttachmentItem.DocumentHash

		Get
			If (Properties("Document_Hashcode").Value Is Nothing) Then
				Return Me.GUID
			End If

			Return OblaTec.BW2Browser.TextConverter.ByteArrayToText(CType(Properties("Document_Hashcode").Value, Byte()))
		End Get
		Set(Value As String)
			Properties("Document_Hashcode").Value = OblaTec.BW2Browser.TextConverter.TextToByteArray(Value)
		End Set
	End Property
	Public Overridable Property Name() As String Implements OblaTec.BW2Browser.BusinessObjects.AttachmentItem.Name
		Get
			Return CStr(Properties("Document_Name").Value)
		End Get
		Set(Value As String)
			Properties("Document_Name").Value = Value
		End Set
	End Property
	Public Overridable Property Extension() As String Implements OblaTec.BW2Browser.BusinessObjects.AttachmentItem.Extension
		Get
			Return CStr(Properties("Document_Type").Value)
		End Get
		Set
			Properties("Document_Type").Value = Value
		End Set
	End Property
	Public Overridable Property Owner() As Long Implements OblaTec.BW2Browser.BusinessObjects.AttachmentItem.Owner
		Get
			Return CType(Properties("Document_Personnel_ID").Value, Long)
		End Get
		Set
			Properties("Document_Personnel_ID").Value = Value
		End Set
	End Property
	''' <summary>
	''' Name and extension are joined and cleaned; checkout, copy and temp paths all end with this
	''' name.
	''' </summary>
	Public Overridable ReadOnly Property DisplayFilename As String Implements OblaTec.BW2Browser.BusinessObjects.AttachmentItem.DisplayFilename
		Get
			Return If(Common.StringFunctions.CleanFilename(Me.Name & Me.Extension), "")
		End Get
	End Property
	Public Overridable Function GetBytes() As Byte() Implements OblaTec.BW2Browser.BusinessObjects.AttachmentItem.GetBytes
		Return FileManager.GetFileBytes(Me.GetDocumentCopy())
	End Function

	''' <summary>
	''' Prefers the checked-out file so the user sees their own edits; otherwise fetches or reuses
	''' the cached copy and marks it read-only.
	''' </summary>
	Public Function GetDocumentCopy() As String Implements OblaTec.BW2Browser.BusinessObjects.AttachmentItem.GetDocumentCopy
		' Return a filename to a file where a copy of the document is stored

		Dim filename As String

		filename = Me.GetFileFromCheckout()

		If (filename.IsEmpty) Then
			filename = Me.GetFileFromCopy()

			Dim fi As New System.IO.FileInfo(filename)
			' Make it read-only, since it is a copy...!!!!
			fi.Attributes = fi.Attributes Or FileAttributes.ReadOnly
		End If

		Return filename
	End Function
	Private Function GetLocalCopyFullPath()
		Return GetLocalCopyPath() & DisplayFilename
	End Function
	''' <summary>
	''' Also writes serial letter infos beside the file; any error makes it return Nothing.
	''' </summary>
	Private Function GetFileFromCheckout() As String
		' Return path to the checked out document
		Try
			Dim strFilename As String

			strFilename = Me.GetLocalCheckoutFileName()
			If (Not File.Exists(strFilename)) Then
				Return Nothing
			End If
			Me.CreateDocumentInfos(strFilename)
			Return strFilename

		Catch
			Return Nothing
		End Try

	End Function

	''' <summary>
	''' The cache is reused only when its hash equals DocumentHash; otherwise it is deleted and
	''' downloaded again.
	''' </summary>
	Private Function GetFileFromCopy() As String
		Dim strFilename As String = Me.GetLocalCopyFullPath()

		FileTools.AssertPathExists(strFilename, True)
		If (File.Exists(strFilename) = False OrElse Me.DocumentHash <> DocumentAttachmentManager.GetDocumentHash(strFilename)) Then
			Me.DeleteFile(strFilename)
			GetFile(strFilename)
		Else
			Me.CreateDocumentInfos(strFilename)
		End If

		Return strFilename
	End Function
	''' <summary>
	''' Writes the lock fields after the write check without saving them; a failed check only shows
	''' a message in interactive, non-silent runs.
	''' </summary>
	Public Overridable Sub LockAttachment(Show As Boolean) Implements OblaTec.BW2Browser.BusinessObjects.AttachmentItem.LockAttachment
		Try
			CheckWriteAccess()
		Catch ex As Exception When Me.Application.Interactive AndAlso (Me.Silent = False) AndAlso (Me.SuppressSubRequests = False)
			Me.MsgBox(ex.Message, "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")

			Exit Sub
		End Try

		Me.Lock()

		Properties("Document_Lock_User_ID").Value = Me.Portal.User.ID
		Properties("Document_Lock_Date").Value = Date.Now
		Properties("Document_Lock_Computer").Value = System.Environment.MachineName
	End Sub
	<CallableAction(CallableActionMode.OpenForWrite)>
	Public Overridable Sub OpenDocumentCopy() Implements OblaTec.BW2Browser.BusinessObjects.AttachmentItem.OpenDocumentCopy
		CheckAccess(Me.DisplayFilename)
		Me.OpenDocument(Me.GetDocumentCopy(), "open")
	End Sub

	''' <summary>
	''' The bytes replace the checked-out file and are then uploaded through SetDocument, which also
	''' clears the lock fields.
	''' </summary>
	Public Overridable Sub SetBytes(b() As Byte) Implements OblaTec.BW2Browser.BusinessObjects.AttachmentItem.SetBytes
		FileTools.AssertPathExists(Me.GetLocalCheckoutFileName(), True)

		Using fs As New FileStream(Me.GetLocalCheckoutFileName(), FileMode.Create)

		fs.Write(b, 0, b.Length)
		End Using

		Me.SetDocument(Me.GetLocalCheckoutFileName())
	End Sub

	''' <summary>
	''' NoSave drops local changes through UndoCheckOut; otherwise CheckIn uploads them.
	''' </summary>
	Public Overridable Sub UnlockAttachment(Optional NoSave As Boolean = False) Implements OblaTec.BW2Browser.BusinessObjects.AttachmentItem.UnlockAttachment
		If (NoSave) Then
			Me.UndoCheckOut()
		Else
			Me.CheckIn()
		End If
	End Sub

	''' <summary>
	''' Uploads an outside file as the document's new content through a temporary copy, updates
	''' size, hash and lock fields, and moves the temporary copy into the local copy cache.
	''' </summary>
	Public Overridable Sub SetDocument(filename As String) Implements OblaTec.BW2Browser.BusinessObjects.AttachmentItem.SetDocument
		Dim nguidFilename As String
		Dim sourceFilename As String

		If (Application.ProgressBarProvider.ProgressBarVisible) Then
			Application.ProgressBarProvider.ProgressBarText = GetCaptionByKey("UploadDocument")
			Application.ProgressBarProvider.ProgressBarPercent = 80
		End If

		Dim nguid As String = System.Guid.NewGuid.ToString

		sourceFilename = filename
		nguidFilename = GetLocalTempFileName(nguid)
		FileTools.AssertPathExists(nguidFilename, True)

		If (File.Exists(nguidFilename)) Then
			File.SetAttributes(nguidFilename, File.GetAttributes(nguidFilename) And Not (FileAttributes.ReadOnly))
		End If

		Dim fi As New FileInfo(sourceFilename)

		' The size is rounded to whole MB; for example 10.4 MB becomes 10 and is copied inline,
		' while 10.6 MB becomes 11 and is copied in a background process on the UI thread.
		Dim fSize As Long = CType(fi.Length / 1024 / 1024, Long)
		Dim createTime As Date
		Dim updateTime As Date

		If (Application.OnWinFormsUIThread AndAlso fSize > 10) Then
			Dim ex As Exception = Nothing
			Me.ExecuteAsBackgroundProcess(New BackgroundProcessSettings() With {
						 .Title = GetCaptionByKey("UploadDocument"),
						 .IconName = "importfolder",
						 .TitleIconName = "filetransfer",
						 .IsAutoDispose = True,
						 .IsAllowCancel = False
					   },
						Sub(p As OblaTec.BW2Browser.IBackgroundProcess)
							p.SetStatusInfo(GetCaptionByKey("Copying..."))

							Try
								File.Copy(sourceFilename, nguidFilename)
							Catch ex1 As Exception
								ex = ex1
							End Try

						End Sub)
			' An exception caught inside the background copy is rethrown here, so the caller sees
			' it.
			If ex IsNot Nothing Then
				Throw ex
			End If
		Else
			File.Copy(sourceFilename, nguidFilename)
		End If

		' Only new documents take creation and write times from the source file.
		If (ID = 0) Then
			createTime = fi.CreationTime
			updateTime = fi.LastWriteTime
		End If

		If (File.Exists(nguidFilename)) Then
			File.SetAttributes(nguidFilename, File.GetAttributes(nguidFilename) And Not (FileAttributes.ReadOnly))
		End If

		Try
			Me.LongTermAction("PutFile", String.Empty, nguidFilename)

			m_Modified = True
			Me.SetReadWrite()
			If (ID = 0) Then
				Properties("Document_Modification_User_ID").Value = Portal.User.ID
				Properties("Document_Modification_Date").Value = FileFunctions.ToModificationDate(updateTime)

				Properties("Document_Creation_User_ID").Value = Portal.User.ID
				Properties("Document_Creation_Date").Value = FileFunctions.ToCreationDate(createTime, CType(Properties("Document_Creation_Date").Value, Date))
			End If

			' Setting new content always releases any lock.
			Properties("Document_Lock_User_ID").Value = Nothing
			Properties("Document_Lock_Date").Value = Nothing
			Properties("Document_Lock_Computer").Value = ""
			Properties("Document_Size").Value = fi.Length
			Me.DocumentHash = DocumentAttachmentManager.GetDocumentHash(nguidFilename)

			' A failure while moving the copy into the cache is ignored, since the upload has
			' already succeeded.
			Try
				Dim filenameInCopy As String = Me.GetLocalCopyPath() & Me.DisplayFilename

				If (File.Exists(filenameInCopy)) Then
					If (File.Exists(filenameInCopy)) Then
						File.SetAttributes(filenameInCopy, File.GetAttributes(filenameInCopy) And Not (FileAttributes.ReadOnly))
					End If
					File.SetAttributes(filenameInCopy, FileAttributes.Normal)
					File.Delete(filenameInCopy)
				End If
				FileTools.AssertPathExists(filenameInCopy, True)
				File.Move(nguidFilename, filenameInCopy)
			Catch
			End Try
		Catch ex As Exception
			' On failure the temporary copy is removed and the original exception is rethrown.
			If (File.Exists(nguidFilename)) Then
				Try
					File.Delete(nguidFilename)
				Catch
				End Try
			End If
			Throw ex
		End Try
	End Sub

	''' <summary>
	''' Starts the file with a shell verb, or hands serial letters to OpenSerialLetter; only "open"
	''' is logged as a Read protocol entry.
	''' </summary>
	Public Overridable Sub OpenDocument(filename As String, Optional verb As String = "open")
		If verb = "open" Then WriteDocumentProtocol(DocumentActionType.Read)
		Dim fileInfo As FileInfo = New FileInfo(filename)
		' The docinfo file beside the document decides whether an active serial letter opens
		' through the office integration.
		If IsSerialLetter() AndAlso File.Exists(fileInfo.DirectoryName & m_SerialLetterName) Then
			OpenSerialLetter(filename, Nothing, Nothing, Nothing, verb)
			Exit Sub
		End If
		verb = verb.ToLower(System.Globalization.CultureInfo.InvariantCulture)

		Dim psi As ProcessStartInfo = New ProcessStartInfo(filename)
		psi.UseShellExecute = True

		SetProcessVerb(psi, verb)

		' A blocked file with a verb other than "open" is not launched; Explorer opens with the
		' file selected instead.
		If (Portal.Application.FileManager.BlockingLevel(filename) > 0) Then
			If verb <> "open" OrElse verb = "" Then 'The user could not choose to open the file and will be enforced to launch in the explorer
				Shell("Explorer.exe /e,/root,""" & fileInfo.DirectoryName & """,/select,""" & fileInfo.FullName & """", AppWinStyle.NormalFocus, False, -1)

				Exit Sub
			End If
		End If

		Dim p As Process = New Process()

		p.StartInfo = psi

		' EnableRaisingEvents is set only for the edit verb.
		If (String.Equals(psi.Verb, "edit", StringComparison.InvariantCultureIgnoreCase)) Then
			p.EnableRaisingEvents = True
		End If

		Try
			p.Start()
		Catch ex As System.ComponentModel.Win32Exception When ex.NativeErrorCode = DocumentBase.ERROR_NO_ASSOCIATION

			' Without an association, "open" is retried with the default verb and then falls back
			' to Explorer; other verbs only show the error.
			If verb = "open" Then
				Try
					p.StartInfo.Verb = String.Empty
					p.Start()
				Catch ex2 As System.ComponentModel.Win32Exception When ex2.NativeErrorCode = DocumentBase.ERROR_NO_ASSOCIATION
					Shell("Explorer.exe /e,/root,""" & fileInfo.DirectoryName & """,/select,""" & fileInfo.FullName & """", AppWinStyle.NormalFocus, False, -1)
				Catch ex2 As Exception
					Me.MsgBox(ex2.Message & vbNewLine & ex2.StackTrace, "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
				End Try
			Else
				Me.MsgBox(ex.Message & vbNewLine & ex.StackTrace, "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
			End If

		Catch ex As Exception
			Me.MsgBox(ex.Message & vbNewLine & ex.StackTrace, "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")

		End Try
	End Sub
	''' <summary>
	''' Keeps the verb when the file supports it and otherwise falls back to "Open", logging any
	''' verb other than "edit".
	''' </summary>
	Private Function SetProcessVerb(processInfo As ProcessStartInfo, verb As String)
		If processInfo.Verbs.Any(Function(a) a.Equals(verb, StringComparison.InvariantCultureIgnoreCase)) Then
			processInfo.Verb = verb
		ElseIf verb.Equals("edit", StringComparison.InvariantCultureIgnoreCase) Then
			processInfo.Verb = "Open"
		Else
			Portal.Trace.Log($"Verb: [{verb}] is not supported to start process for file: {processInfo.FileName}. This verb was changed to 'Open'", Me)
			processInfo.Verb = "Open"
		End If
	End Function

	''' <summary>
	''' If the attachment manager is not a DocumentAttachmentManager, CType throws and the path
	''' under My Documents is used.
	''' </summary>
	Public Function GetDocumentBasePath() As String
		Try
			Return CType(Portal.Application.FileManager.AttachmentManager, DocumentAttachmentManager).GetDocumentBasePath()
		Catch
			Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments) & "\BW2_Documents\"
		End Try

	End Function
	Public Function GetDocumentShortPath() As String
		Try
			Return CType(Portal.Application.FileManager.AttachmentManager, DocumentAttachmentManager).GetDocumentShortPath()
		Catch
			Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments) & "\BW2_Documents\"
		End Try

	End Function

	Public Function GetDocumentShortCopyPath() As String
		Try
			Return CType(Portal.Application.FileManager.AttachmentManager, DocumentAttachmentManager).GetDocumentShortCopyPath()
		Catch
			Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments) & "\BW2_Documents\Copy\"
		End Try

	End Function

	Public Overridable Function GetLocalCheckoutFileName() As String
		Return Me.GetLocalCheckoutPath() & Me.DisplayFilename
	End Function
	''' <summary>
	''' Each document has its own checkout folder named after its GUID, so two files with the same
	''' name do not clash.
	''' </summary>
	Public Overridable Function GetLocalCheckoutPath() As String
		Return GetDocumentBasePath() & "CheckedOut\" & Me.Document_GUID & "\"
	End Function
	''' <summary>
	''' Falls back to the short copy path when the full path would reach the 260-character Windows
	''' path limit.
	''' </summary>
	Public Overridable Function GetLocalCopyPath() As String
		Dim Path As String = GetDocumentBasePath() & "Copy\" & Me.Document_GUID & "\"
		Dim f As String = If(Me.DisplayFilename, "")


		If Path.Length + f.Length >= 260 Then
			Return GetLocalShortCopyPath()
		Else
			Return Path
		End If

	End Function
	''' <summary>
	''' Drops the GUID subfolder when even that path would reach 260 characters.
	''' </summary>
	Private Function GetLocalShortPath() As String
		Dim Path As String

		Path = GetDocumentShortPath() & Me.Document_GUID & "\"
		If Path.Length + Me.DisplayFilename.Length >= 260 Then
			Return GetDocumentShortPath()
		Else
			Return Path

		End If

	End Function


	Private Function GetLocalShortCopyPath() As String
		Dim Path As String
		Path = GetDocumentShortCopyPath() & Me.Document_GUID & "\"
		If Path.Length + Me.DisplayFilename.Length >= 260 Then
			Return GetDocumentShortCopyPath()
		Else
			Return Path
		End If
	End Function

	''' <summary>
	''' Builds "&lt;base&gt;Copy\&lt;docGUID&gt;_&lt;guid&gt;_&lt;name&gt;" and drops the document
	''' GUID when the folder part is over 248 characters or the whole path reaches 260.
	''' </summary>
	Public Overridable Function GetLocalTempFileName(AdditionalGuid As String) As String
		Dim Path As String
		Path = GetDocumentBasePath() & "Copy\" & Me.Document_GUID & "_" & AdditionalGuid & "_"
		Dim fn As String = Me.DisplayFilename
		'http://msdn.microsoft.com/en-us/library/windows/desktop/aa365247(v=vs.85).aspx
		If Path.Length > 248 OrElse (Path.Length + fn.Length >= 260) Then
			If AdditionalGuid <> "" Then
				Path = GetDocumentBasePath() & "Copy\" & AdditionalGuid & "_"
			Else ' else do not use additionalGuid
				Path = GetDocumentBasePath() & "Copy\"
			End If

		End If

		' If the path is still too long, the short path is used, and the additional GUID is lost,
		' so two temp files for the same document can share a name.
		If Path.Length + fn.Length >= 260 Then
			Return GetLocalShortPath() & Me.DisplayFilename 'get the shortest path which fits still into 260 chars!
		End If
		Return Path & fn
	End Function

	Protected Overridable ReadOnly Property Document_ID As Long
		Get
			Return Me.ID
		End Get
	End Property

	Protected Overridable ReadOnly Property Document_GUID As String
		Get
			Return Me.GUID
		End Get
	End Property

	''' <summary>
	''' Uploads the checked-out file as a new revision; with release it also unlocks, saves and
	''' cleans up the local checkout.
	''' </summary>
	Public Overridable Sub PutFile(Optional release As Boolean = False)
		If (CLng(Properties("Document_Lock_User_ID").Value) <> Portal.User.ID) Then
			Throw New BW2Exception("DocumentNotCheckedOut")
		End If

		Dim nguidFilename As String
		Dim filename As String

		Dim nguid As String = System.Guid.NewGuid.ToString
		' A snapshot copy is uploaded, so the checkout file stays untouched for the editor and the
		' snapshot can be moved into the cache afterwards.
		filename = Me.GetLocalCheckoutFileName()
		nguidFilename = Me.GetLocalTempFileName(nguid)

		FileTools.AssertPathExists(nguidFilename, True)
		File.Copy(filename, nguidFilename)

		Dim createTime As Date
		Dim updateTime As Date

		' For a new document the times come from the checkout file, before the snapshot is made.
		If (ID = 0) Then
			Dim fi As New System.IO.FileInfo(filename)
			createTime = fi.CreationTime
			updateTime = fi.LastWriteTime
		End If

		Try
			' MakeVersion runs before the upload, so it records the hash, size and original
			' revision of the content being replaced.
			If (CBool(Properties("Document_Versions_AutoSave").Value)) Then
				MakeVersion()
			End If

			If (IsSerialLetter() OrElse (m_SerialLetterStatusChanged AndAlso IsWordDocument())) Then
				'this can be saved if a serial letter is open unchanged for a long time and the template is modified and saved again 
				' In this case the checkin document info must be removed
				serialLetterDocumentService.Value.UnlinkDocumentInfos(nguidFilename)
			End If

			Me.LongTermAction("PutFile", String.Empty, nguidFilename)
			m_Modified = True

			Dim fi As New System.IO.FileInfo(nguidFilename)

			If (ID = 0) Then
				Properties("Document_Modification_User_ID").Value = Portal.User.ID
				Properties("Document_Modification_Date").Value = FileFunctions.ToModificationDate(updateTime)

				Properties("Document_Creation_User_ID").Value = Portal.User.ID
				Properties("Document_Creation_Date").Value = FileFunctions.ToCreationDate(createTime, CType(Properties("Document_Creation_Date").Value, Date))
			End If

			' In both branches the revision goes up by one whole number, for example "3" to "4" or
			' "" to "1", and the hash is taken from the uploaded snapshot.
			If m_CheckOutWithoutOpen Then
				Properties("Document_Size").ManagedValue = fi.Length
				Properties("Document_Revision").ManagedValue = IncrementVersion(CStr(Properties("Document_Revision").Value), 1, 1)
				Properties("Document_Hashcode").ManagedValue = DocumentAttachmentManager.GetDocumentHash(nguidFilename)
			Else
				Properties("Document_Size").Value = fi.Length
				Properties("Document_Revision").Value = IncrementVersion(CStr(Properties("Document_Revision").Value), 1, 1)
				Me.DocumentHash = DocumentAttachmentManager.GetDocumentHash(nguidFilename)
			End If

			' Only the lock holder can release; a lock held by someone else throws ItemLocked,
			' which also sends the flow into the catch block.
			If (release) Then
				If (CLng(Properties("Document_Lock_User_ID").Value) = Portal.User.ID) Then
					SetReadWrite()
					Properties("Document_Lock_User_ID").Value = Nothing
					Properties("Document_Lock_Date").Value = Nothing
					Properties("Document_Lock_Computer").Value = ""

					If (Me.Visible) Then Me.SaveAndClose()
					DecrementCheckout()
				ElseIf (CLng(Properties("Document_Lock_User_ID").Value) <> 0) Then
					Throw New BW2Exception("ItemLocked")
				End If
			End If
		Catch ex As Exception
			' After a failure release is set False, so the Finally block only deletes the snapshot
			' and keeps the checked-out file for another try.
			release = False
			Try
				Me.Close()
			Catch ex2 As Exception
			End Try

			Throw
		Finally

			Try
				' After a release the snapshot becomes the cached copy, so a later GetDocumentCopy
				' finds a matching hash without downloading; the checkout file, its docinfo file
				' and its folder are then removed.
				If release Then
					Dim filenameInCopy As String = Me.GetLocalCopyPath() & Me.DisplayFilename

					If (File.Exists(filenameInCopy)) Then
						DeleteFile(filenameInCopy)
					End If
					FileTools.AssertPathExists(filenameInCopy, True)
					File.Move(nguidFilename, filenameInCopy)
					If (File.Exists(filename)) Then
						DeleteFile(filename)
						If CStr(Properties("Document_WordAutomationConfigurationXML").Value) <> "" Then
							Dim fullDocInfoPath = filename.Replace(CStr(Properties("Document_Name").Value) & CStr(Properties("Document_Type").Value), m_SerialLetterName.Remove(0, 1))
							If File.Exists(fullDocInfoPath) Then DeleteFile(fullDocInfoPath)
						End If

						Directory.Delete(Me.GetLocalCheckoutPath())
					End If
				Else
					' Without a release the checkout stays and only the snapshot and its docinfo
					' file are removed; errors during cleanup are ignored.
					DeleteFile(nguidFilename)
					If CStr(Properties("Document_WordAutomationConfigurationXML").Value) <> "" Then
						Dim fullDocInfoPath = nguidFilename.Replace(CStr(Properties("Document_Name").Value) & CStr(Properties("Document_Type").Value), m_SerialLetterName.Remove(0, 1))
						If File.Exists(fullDocInfoPath) Then DeleteFile(fullDocInfoPath)
					End If
				End If
			Catch
			End Try
		End Try
	End Sub

	''' <summary>
	''' Fills localpath with the current content, trying a hash-matching local file first, then the
	''' copy cache, and only then the server.
	''' </summary>
	Public Overridable Sub GetFile(localpath As String)
		Dim guidfilename As String

		Try

			' A local file whose hash matches is kept as it is.
			If (File.Exists(localpath) AndAlso Me.DocumentHash = DocumentAttachmentManager.GetDocumentHash(localpath)) Then
				Me.CreateDocumentInfos(localpath)

				Exit Sub
			End If

			guidfilename = Me.GetLocalCopyPath() & Me.DisplayFilename
			' The cache is tried only when localpath is not the cache file itself; a matching
			' cache file replaces whatever is at localpath.
			If (localpath <> guidfilename) Then
				If (File.Exists(guidfilename) AndAlso Me.DocumentHash = DocumentAttachmentManager.GetDocumentHash(guidfilename)) Then
					Dim localfi As New FileInfo(localpath)

					If localfi.Exists Then
						localfi.Attributes = localfi.Attributes And Not FileAttributes.ReadOnly
						localfi.Delete()
					End If
					File.Copy(guidfilename, localpath)
					localfi = New FileInfo(localpath)
					localfi.Attributes = localfi.Attributes And Not IO.FileAttributes.ReadOnly
					Me.CreateDocumentInfos(localpath)

					Exit Sub
				End If

			End If
		Catch

		End Try
		' Errors in the shortcuts above are swallowed, so the server download is the last resort.
		Me.LongTermAction("GetFile", String.Empty, localpath)
		Me.CreateDocumentInfos(localpath)
	End Sub

	''' <summary>
	''' Downloads a stored version by its GUID, with no cache check.
	''' </summary>
	Public Overridable Sub GetFileVersion(localpath As String, version As DocumentVersion)
		Me.LongTermAction("GetFileVersion", version.GUID, localpath)
	End Sub

	''' <summary>
	''' Uploads straight to the file server, with an optional script and no progress UI or thread,
	''' then clears the lock and updates metadata.
	''' </summary>
	Public Overridable Sub SetFileSync(filename As String, Optional dbs As OblaTec.BW2Browser.Database.DBScript = Nothing)
		' This SetFile command is not allowed to be called in an interactive application.
		' Because it does not polute the "Application.TimeConsumingTransaction"
		Dim nguid As String
		Dim nguidFilename As String
		Dim sourceFilename As String

		nguid = System.Guid.NewGuid.ToString
		sourceFilename = filename
		nguidFilename = Me.GetLocalTempFileName(nguid)

		FileTools.AssertPathExists(nguidFilename, True)
		File.Copy(sourceFilename, nguidFilename)

		Dim createTime As Date
		Dim updateTime As Date

		If (Me.ID = 0) Then
			Dim fi As New System.IO.FileInfo(sourceFilename)
			createTime = fi.CreationTime
			updateTime = fi.LastWriteTime
		End If

		Try
			' Unlike LongTermAction, there is no size limit check and no thumbnail update here.
			Portal.FileServer.PutDBFile(Me.GUID, Me.Extension, nguidFilename, Me.IsAttachment, dbs)
			m_Modified = True
			SetReadWrite()

			Dim fi As New System.IO.FileInfo(nguidFilename)
			If (ID = 0) Then
				Properties("Document_Modification_User_ID").Value = Portal.User.ID
				Properties("Document_Modification_Date").Value = FileFunctions.ToModificationDate(updateTime)

				Properties("Document_Creation_User_ID").Value = Portal.User.ID
				Properties("Document_Creation_Date").Value = FileFunctions.ToCreationDate(createTime, CType(Properties("Document_Creation_Date").Value, Date))
			Else
				Properties("Document_Revision").Value = IncrementVersion(CStr(Properties("Document_Revision").Value), 1, 1)
			End If

			Properties("Document_Lock_User_ID").Value = Nothing
			Properties("Document_Lock_Date").Value = Nothing
			Properties("Document_Lock_Computer").Value = ""
			Properties("Document_Size").Value = fi.Length
			Me.DocumentHash = DocumentAttachmentManager.GetDocumentHash(nguidFilename)
		Finally
			Try
				File.SetAttributes(nguidFilename, FileAttributes.Normal)
				File.Delete(nguidFilename)
			Catch
			End Try

		End Try

	End Sub

#End Region

#Region "Versioning"
	''' <summary>
	''' Records the state before this check-in as a version item plus a file version, in its own
	''' transaction; unsaved documents get no version.
	''' </summary>
	Private Sub MakeVersion()
		If (Me.ID <> 0) Then
			Using dbs As OblaTec.BW2Browser.Database.DBScript = Portal.CreateDBScript()
			Dim version As String


			dbs.AddBeginTransaction()
			dbs.AddCommitAllTransactionsOnExecute()

			' OriginalValue gives the values from before this edit, so the version describes the
			' content being replaced.
			version = CStr(Me.Properties("Document_Version").OriginalValue)

			Dim DocumentVersionItem As BusinessItem = CreateItem("2de89eb1-afb7-404f-86ff-4ca32d5890e9", True)

			DocumentVersionItem.Properties("DocumentVersion_Document_ID").Value = ID
			DocumentVersionItem.Properties("DocumentVersion_User_ID").Value = Me.Portal.User.ID
			DocumentVersionItem.Properties("DocumentVersion_Date").Value = Me.Properties("Document_Modification_Date").OriginalValue
			DocumentVersionItem.Properties("DocumentVersion_DisplayFilename").Value = Me.DisplayFilename
			DocumentVersionItem.Properties("DocumentVersion_Size").Value = Me.Properties("Document_Size").Value
			DocumentVersionItem.Properties("DocumentVersion_Version").Value = version
			DocumentVersionItem.Properties("DocumentVersion_Revision").Value = Me.Properties("Document_Revision").OriginalValue
			DocumentVersionItem.Properties("DocumentVersion_Hashcode").Value = Me.Properties("Document_Hashcode").Value

			DocumentVersionItem.SaveAndCloseToDBScript(dbs, True)

			' The file version is tied to the new version item's GUID and created in the same
			' transaction.
			Portal.FileServer.CreateDBFileVersion(Me.GUID, DocumentVersionItem.GUID, dbs)
			dbs.Execute()
			End Using
		End If
	End Sub
#End Region

	''' <summary>
	''' Returns a read-only local copy of a version, reusing the cached file while its hash matches
	''' the version hash.
	''' </summary>
	<CallableAction(CallableActionMode.OpenReadOnly)>
	Public Overridable Function GetDocumentVersionCopy(version As DocumentVersion) As String
		Dim path As String = version.Path

		' Each version has its own folder, "<docGUID>_<versionGUID>", so versions never overwrite
		' each other or the current copy.
		Dim copyFilename = Me.GetDocumentBasePath() & "Copy\" & Me.Document_GUID & "_" & version.GUID & "\" & version.DisplayFilename

		FileTools.AssertPathExists(copyFilename, True)

		If (File.Exists(copyFilename)) Then
			If (version.DocumentHash = DocumentAttachmentManager.GetDocumentHash(copyFilename)) Then
				Return copyFilename
			Else
				Dim fi As New FileInfo(copyFilename)

				fi.Attributes = fi.Attributes And Not (FileAttributes.ReadOnly)
				fi.Delete()
			End If
		End If

		Me.GetFileVersion(copyFilename, version)

		Dim fi2 As New FileInfo(copyFilename)

		' The downloaded copy is marked read-only so edits there are not taken for the live
		' document.
		fi2.Attributes = fi2.Attributes Or FileAttributes.ReadOnly

		Return copyFilename
	End Function

	<CallableAction(CallableActionMode.OpenReadOnly)>
	Public Overridable Sub OpenDocumentVersionCopy(version As DocumentVersion)
		OpenDocument(GetDocumentVersionCopy(version), "open")
	End Sub
	<CallableAction(CallableActionMode.OpenReadOnly)>
	Public Overridable Sub PrintDocumentVersion(version As DocumentVersion)
		OpenDocument(GetDocumentVersionCopy(version), "print")

	End Sub

	''' <summary>
	''' True only when this user holds the lock and the checkout file exists on this machine; the
	''' machine name is not compared.
	''' </summary>
	Public ReadOnly Property IsCheckedOutHere As Boolean
		Get
			If (CLng(Properties("Document_Lock_User_ID").Value) = Portal.User.ID AndAlso File.Exists(Me.GetLocalCheckoutFileName())) Then
				Return True
			End If
		End Get
	End Property

	''' <summary>
	''' Any lock that does not count as checked out here, including this user's lock on another
	''' machine.
	''' </summary>
	Public ReadOnly Property IsCheckedOutOther As Boolean
		Get
			Return (CLng(Properties("Document_Lock_User_ID").Value) <> 0 AndAlso Me.IsCheckedOutHere = False)
		End Get
	End Property

	''' <summary>
	''' Counts as a serial letter only for a word-processor file with status Activated; any error is
	''' logged and returns False.
	''' </summary>
	Protected Function IsSerialLetter() As Boolean
		Try
			If (IsWordDocument() AndAlso CLng(Me.Properties("Document_SerialLetter_Status_Dimension_ID").Value) = SerialLetterStatus.ID.Activated) Then
				Return True
			End If
		Catch ex As Exception
			Portal.Trace.Log(ex, Me)
		End Try
		Return False
	End Function

	Public Function IsSerialLetterDetached() As Boolean
		Try
			If (IsWordDocument() AndAlso CLng(Me.Properties("Document_SerialLetter_Status_Dimension_ID").Value) = SerialLetterStatus.ID.Detached) Then
				Return True
			End If
		Catch ex As Exception
			Portal.Trace.Log(ex, Me)
		End Try
		Return False
	End Function


	''' <summary>
	''' Needs the office integration to report Word installed; without it no document counts as a
	''' serial letter.
	''' </summary>
	Private Function IsWordDocument() As Boolean
		Try
			If OblaTec.BW2Browser.Tools.OfficeIntegration.Word.Application.WordInstalled Then
				Dim fileExt As String = CStr(Me.Properties("Document_Type").Value)
				If fileExt <> "" Then
					If String.Compare(fileExt, ".dot", True) = 0 OrElse String.Compare(fileExt, ".doc", True) = 0 OrElse
					   String.Compare(fileExt, ".dotx", True) = 0 OrElse String.Compare(fileExt, ".docx", True) = 0 Then
						Return True
					End If
				End If
			End If
		Catch ex As Exception
			Me.Portal.Trace.Log(ex, Me)
		End Try
		Return False
	End Function

	''' <summary>
	''' File-based check used by CreateFile; returns False when Word is not installed.
	''' </summary>
	Private Shared Function IsWordDocument(Fi As FileInfo) As Boolean
		If OblaTec.BW2Browser.Tools.OfficeIntegration.Word.Application.WordInstalled Then

			Return (String.Compare(Fi.Extension, ".doc", True) = 0) OrElse
				   (String.Compare(Fi.Extension, ".dot", True) = 0) OrElse
				   (String.Compare(Fi.Extension, ".dotx", True) = 0) OrElse
				   (String.Compare(Fi.Extension, ".docx", True) = 0)
		End If
	End Function


	Private Shared Function IsExcelDocument(Fi As FileInfo) As Boolean
		If OblaTec.BW2Browser.Tools.OfficeIntegration.Excel.Application.ExcelInstalled Then

			Return (String.Compare(Fi.Extension, ".xls", True) = 0) OrElse
				   (String.Compare(Fi.Extension, ".xlt", True) = 0) OrElse
				   (String.Compare(Fi.Extension, ".xltx", True) = 0) OrElse
				   (String.Compare(Fi.Extension, ".xlsx", True) = 0)
		End If
	End Function

	Private Function IsSerialLetterDocumentOpened() As Boolean
		Return False
	End Function

#Region "long term actions"

	''' <summary>
	''' Progress callback from the file server; it turns the byte position into a percentage and
	''' throws a cancellation when the user cancels.
	''' </summary>
	Private Sub Handle_MultiMessageProgress(offset As Long, len As Long)
		' The throw happens inside the transfer, so it reaches BackgroundMethod and is rethrown on
		' the calling thread.
		If (m_cancel) Then
			Throw New OblaTec.BW2Browser.BusinessObjects.BW2CancelledException("Download aborted", Nothing)
		End If

		m_LongSize = len
		Dim LongOffsetPre As Long = m_LongOffset
		m_LongOffset = offset
		If (m_LongOffset = 0) Then
			m_startEstimateTime = Date.Now
		End If

		If (m_LongSize > 0) Then
			' Percent of bytes done, capped at 100; for example offset 5 MB of 20 MB gives 25.
			m_progressValue = Math.Min((m_LongOffset) * 100 / m_LongSize, 100)
			m_CurrentPos = CInt(m_LongOffset)
			m_TotalSize = CInt(m_LongSize)
		End If

		' When the first real offset after zero arrives, the speed baseline is reset so setup time
		' does not distort the estimate.
		If (offset > 0 AndAlso LongOffsetPre = 0) Then
			m_lastTime = Nothing 'restart elapsed time!
			m_lastValue = 0 'value.raw
		End If
		If (m_LongOffset = m_LongSize AndAlso Me.m_ProgressItem IsNot Nothing) Then
			m_ProgressItem.Done()
		End If
	End Sub

	''' <summary>
	''' Runs the stored command against the file server while listening for progress; the Finally
	''' block removes the handler even if the transfer fails.
	''' </summary>
	Private Sub BG_Method()
		AddHandler Portal.FileServer.MultiMessageProgress, AddressOf Handle_MultiMessageProgress

		Try
			Select Case m_BG_Cmd
				Case "GetFile"
					Me.m_direction = 1

					If (File.Exists(Me.m_BG_Localpath)) Then
						File.SetAttributes(Me.m_BG_Localpath, File.GetAttributes(Me.m_BG_Localpath) And Not (FileAttributes.ReadOnly))
					End If
					Try
						Portal.FileServer.GetDBFile(Me.GUID, Me.m_BG_Localpath)
					Catch ex As Exception
						' A failed download deletes the partial file, so later hash checks do not
						' pick it up.
						File.SetAttributes(Me.m_BG_Localpath, FileAttributes.Normal)
						File.Delete(Me.m_BG_Localpath)

						Throw
					End Try

				Case "GetFileVersion"
					Me.m_direction = 1

					If (File.Exists(Me.m_BG_Localpath)) Then
						File.SetAttributes(Me.m_BG_Localpath, File.GetAttributes(Me.m_BG_Localpath) And Not (FileAttributes.ReadOnly))
					End If
					Try
						Portal.FileServer.GetDBFileVersion(Me.m_BG_Remotepath, Me.m_BG_Localpath)
					Catch ex As Exception
						File.SetAttributes(Me.m_BG_Localpath, FileAttributes.Normal)
						File.Delete(Me.m_BG_Localpath)

						Throw
					End Try

				' m_direction 0 marks an upload and 1 a download; the progress item uses it for
				' colour and icon.
				Case "PutFile"
					Me.m_direction = 0
					Portal.FileServer.PutDBFile(Me.GUID, Me.Extension, Me.m_BG_Localpath, Me.IsAttachment, Nothing)
			End Select
		Finally
			RemoveHandler Portal.FileServer.MultiMessageProgress, AddressOf Handle_MultiMessageProgress
		End Try

	End Sub

	''' <summary>
	''' Checks the size limit for uploads, skips downloads that local files already satisfy, runs
	''' the transfer in the background or inline, and updates image metadata after an upload.
	''' </summary>
	Private Sub LongTermAction(cmd As String, remotepath As String, localpath As String)
		If (cmd = "PutFile") Then
			Dim maxSizeMB As Integer = Nortavex.Business.Constants.DocumentManagement.Registry.MaximumDocumentAndAttachmentSizeMB.Value
			Dim fi = New FileInfo(localpath)
			' The size is rounded to whole MB before the compare; for example with a 10 MB limit a
			' 10.4 MB file counts as 10 and passes, while 10.6 MB counts as 11 and is rejected.
			Dim lenMB = CType((fi.Length / 1024) / 1024, Integer)
			If (lenMB > maxSizeMB) Then
				Dim messageKey As String = "ErrorMessageForFileIsLargerThenMax"
				Dim localpathKey As String = "localpath"
				Dim maxSizeKey As String = "MaximumDocumentAndAttachmentSizeMB"
				Dim message As String = "The file '[{" & localpathKey & "}]' is larger than [{" & maxSizeKey & "}] MB!"
				Dim sizeException As New Nortavex.LocalizableException(messageKey, message)
				sizeException.LocalizableMessage.SetString(localpathKey, localpath)
				sizeException.LocalizableMessage.SetInt32(maxSizeKey, maxSizeMB)
				Throw sizeException
			End If
		End If
		If (cmd = "GetFile") Then
			Try
				' An existing file at localpath is kept only when its hash matches DocumentHash;
				' otherwise it is downloaded again. When it is missing, a copy-folder file whose
				' hash matches DocumentHash is used in place of a server download.
				If (Not File.Exists(localpath)) Then
					'document is not in checkout ,
					'need to check if it is in copy directory (is there no lock user, maybe it has been undo checked out!)

					Dim filenameInCopy As String = Me.GetLocalCopyPath() & Me.DisplayFilename

					If (localpath <> filenameInCopy AndAlso File.Exists(filenameInCopy) AndAlso Me.DocumentHash = DocumentAttachmentManager.GetDocumentHash(filenameInCopy)) Then
						File.Copy(filenameInCopy, localpath)
						Dim localfi As New FileInfo(localpath)
						localfi.Attributes = localfi.Attributes And Not (FileAttributes.ReadOnly)

						Exit Sub
					End If
				ElseIf (Me.DocumentHash = DocumentAttachmentManager.GetDocumentHash(localpath)) Then
					Exit Sub
				End If
			Catch
			End Try
		End If


		' These fields hand the command to BG_Method, which has no parameters.
		m_BG_Cmd = cmd
		m_BG_Localpath = localpath
		m_BG_Remotepath = remotepath
		' Background threads are used only when the manager allows them and the start item is
		' visible; otherwise the transfer blocks the caller.
		If (Me.Application.FileManager.AttachmentManager.AllowBackgroundProcessing AndAlso Portal.Application.StartItem.Visible) Then
			PerformLongTermAction("", "", AddressOf BG_Method)
		Else
			Me.BG_Method()
		End If

		' After an image upload the thumbnail, width and height are refreshed from the same file;
		' failures here are ignored.
		If cmd = "PutFile" AndAlso ImageHelper.IsImageFileExtension(IO.Path.GetExtension(localpath)) Then
			Try
				' At this point the blob already contains the full image
				Dim imageData As Byte() = File.ReadAllBytes(localpath)
				TrySetThumbnail(imageData)

				' Store image dimensions
				Using ms As New MemoryStream(imageData, False)
					Using img As System.Drawing.Image = System.Drawing.Image.FromStream(ms)
						Properties("Document_Width").Value = img.Width
						Properties("Document_Height").Value = img.Height
					End Using
				End Using
			Catch e As Exception
			End Try
		End If
	End Sub

	''' <summary>
	''' State shared between PerformLongTermAction, the background thread and the progress timer.
	''' </summary>
	Dim m_method As ThreadStart
	Dim m_ex As Exception
	Dim m_detectedLTA As Boolean
	''' <summary>
	''' WithEvents wires m_timer_Tick automatically whenever a new timer is assigned.
	''' </summary>
	WithEvents m_timer As Windows.Forms.Timer
	Dim m_startRequestTime As Date
	Dim m_startResponseTime As Date
	''' <summary>
	''' Created only once a transfer looks long enough to show; its Cancel event sets m_cancel.
	''' </summary>
	WithEvents m_ProgressItem As OblaTec.BW2Browser.SystemSolution.ProgressItem
	Private m_cancel As Boolean = False ' set to true if someone cancels the current operation
	Private m_progressValue As Double = 0  ' the current progress value
	Private m_lastValue As Double = 0 ' last value for progress calculation
	Private m_lastTime As Date ' last time for progress calculation
	Private m_startEstimateTime As Date
	Private m_TotalSize As Integer
	Private m_CurrentPos As Integer
	Private m_direction As Integer = 0
	Private m_estimate As Integer = 0
	Private m_cap As String = ""
	Private m_filenameToAdd As String = ""
	Private m_Modified As Boolean = False
	''' <summary>
	''' Docinfo file name with a leading backslash, so it can be appended straight to a folder path;
	''' callers strip the backslash when only a name is wanted.
	''' </summary>
	Protected Const m_SerialLetterName As String = "\_docinfo.dat"

	''' <summary>
	''' Runs the method on a new thread while the calling thread pumps events, marks the attachment
	''' parent busy for the whole run, and rethrows any error from the thread.
	''' </summary>
	Private Sub PerformLongTermAction(caption As String, pic As String, method As ThreadStart)
		Dim destactid As Long

		' A ResolveID target has no real ID yet, so no parent is marked busy.
		If (Not TypeOf Me.Properties("Document_AttachmentOf_Item_ID").Value Is ResolveID) Then
			destactid = CLng(Me.Properties("Document_AttachmentOf_Item_ID").Value)
		End If

		If (destactid <> 0) Then
			CType(Me.Application.FileManager.AttachmentManager, OblaTec.BW2Browser.BusinessObjects.AttachmentManagerBase).ModifyBusy(destactid, True)
		End If

		Try
			Me.m_method = method
			m_ex = Nothing
			m_detectedLTA = False

			' Initialize an event named "syncEvent" as nonsignaled
			Dim syncEvent As New ManualResetEvent(False)
			' Our thread that does the long-time-action

			Dim bgThread As New Threading.Thread(AddressOf BackgroundMethod)
			' The thread name carries the command and remote path, which helps when looking at
			' running threads.
			bgThread.Name = "Long-Term-Action " & Me.m_BG_Cmd & " on " & m_BG_Remotepath
			Me.BeforeLongTermAction(caption, pic)
			Me.Application.DoEvents(False)

			' A 220 ms timer calls UpdateProgress while the loop below keeps the UI responsive.
			Me.m_timer = New Windows.Forms.Timer()
			Me.m_timer.Interval = 220
			Me.m_timer.Enabled = True
			Try
				bgThread.Start(syncEvent)

				' The event is polled every 10 ms and events are pumped between polls until the
				' thread signals the end.
				While (syncEvent.WaitOne(10, False) = False)
					Me.Application.DoEvents(False)
				End While
			Catch ex As Exception
				Me.Log(ex)
			End Try

			If (Me.m_timer IsNot Nothing) Then
				Me.m_timer.Enabled = False
				Me.m_timer.Dispose()
				Me.m_timer = Nothing
			End If
			Me.Application.DoEvents(False)
			Me.Application.DoEvents(False)
			Me.AfterLongTermAction()
			Me.Application.DoEvents(False)
			Me.m_method = Nothing
			' An exception caught on the background thread is rethrown here, after the progress UI
			' has been closed.
			If (m_ex IsNot Nothing) Then
				Throw Me.m_ex
			End If
		Finally
			If (destactid <> 0) Then
				CType(Me.Application.FileManager.AttachmentManager, OblaTec.BW2Browser.BusinessObjects.AttachmentManagerBase).ModifyBusy(destactid, False)

			End If
		End Try
	End Sub

	''' <summary>
	''' Stores any exception in m_ex instead of letting it end the thread, and always signals
	''' syncEvent so the waiting loop finishes.
	''' </summary>
	Private Sub BackgroundMethod(syncEvent As System.Threading.ManualResetEvent)
		m_startRequestTime = Date.Now
		Try
			Me.m_method.Invoke()
		Catch ex1 As Exception
			m_ex = ex1
		End Try

		syncEvent.Set()

	End Sub

	Private Sub BeforeLongTermAction(caption As String, pic As String)

		m_startRequestTime = Date.Now
		m_cancel = False
		m_lastTime = Nothing
		m_lastValue = 0
	End Sub

	''' <summary>
	''' Builds the progress item once, showing the file name, the attachment target when there is
	''' one, and direction-specific colour and title.
	''' </summary>
	Private Sub DetectedLongTermAction()
		If (Me.m_ProgressItem Is Nothing) Then

			m_ProgressItem = Portal.CreateProgressItem()
			m_ProgressItem.AllowCancel = True
			m_ProgressItem.TitleIcon = "filetransfer"

			m_ProgressItem.Line1 = DisplayFilename

			Dim line2 As String = ""

			' The target text comes from the cache when it is there, otherwise from the business
			' object's medium display format.
			If (AttachedToID <> 0) Then
				line2 = GetCaptionByKey("AttachedTo") & " "

				If (Portal.Cache.CacheExists(AttachedToID)) Then
					line2 = line2 & Portal.Cache.GetItemTextMedium(AttachedToID)
				Else
					Dim attToBoid As Long = Portal.GetItemBOID(AttachedToID)

					If (attToBoid <> 0) Then
						Dim boi As OblaTec.BW2Browser.Infos.BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos.Item(attToBoid)

						If (boi.CacheDefaultFormatMedium <> "") Then
							line2 = line2 & Properties("Document_AttachmentOf_Item_ID").GetDisplayText(boi.CacheDefaultFormatMedium, "*")
						End If
					End If
				End If
			End If
			m_ProgressItem.Line2 = line2
			If (Me.m_direction = 0) Then
				Me.m_ProgressItem.ProgressColor = System.Drawing.Color.DarkGreen
				m_ProgressItem.Title = GetCaptionByKey("UploadProgress")
				m_ProgressItem.TitleIcon = "filetransfer_up"

			Else
				Me.m_ProgressItem.ProgressColor = System.Drawing.Color.DarkBlue
				m_ProgressItem.Title = GetCaptionByKey("DownloadProgress")
				m_ProgressItem.TitleIcon = "filetransfer_down"
			End If

			m_ProgressItem.ProgressPercent = m_progressValue
			Me.m_ProgressItem.Show()
		End If
	End Sub

	''' <summary>
	''' Pushes a last update, closes the item and resets cancellation for the next transfer.
	''' </summary>
	Private Sub AfterLongTermAction()
		If (Me.m_ProgressItem IsNot Nothing) Then
			Me.UpdateProgress()
			m_ProgressItem.Done()
			m_cancel = False
			Me.m_ProgressItem = Nothing
		End If

	End Sub

	Private Sub m_ProgressItem_Cancel(ProgressItem As OblaTec.BW2Browser.SystemSolution.ProgressItem) Handles m_ProgressItem.Cancel
		m_cancel = True
	End Sub

	''' <summary>
	''' The timer is paused during the update so a slow update cannot overlap the next tick; errors
	''' are ignored.
	''' </summary>
	Private Sub m_timer_Tick(sender As System.Object, e As System.EventArgs) Handles m_timer.Tick
		Try
			Me.m_timer.Enabled = False

			UpdateProgress()

			Me.m_timer.Enabled = True

		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' Updates percent, estimate and size text at most once per second, and creates the progress
	''' item when a transfer has run at least 2 seconds with at least 5 seconds left.
	''' </summary>
	Private Sub UpdateProgress()
		Dim updateProgressAndEstimate As Boolean = False
		Dim showProgressItem As Boolean = False

		If (m_progressValue <> m_lastValue) Then
			Dim now As Date = Date.Now

			' The first change with no baseline only sets the baseline; estimates need two
			' measurements.
			If (m_lastTime = Nothing OrElse now.Subtract(Me.m_lastTime).TotalMilliseconds >= 1000) Then ' Report each 1000 ms
				If (m_lastTime <> Nothing AndAlso m_progressValue > 0 AndAlso m_progressValue < 100) Then
					' ratio projects the remaining time from the latest step, ratio2 from the
					' average since start; for example 20% to 30% in 2 s, after 6 s in total,
					' gives 14 s for each.
					Dim ratio As Double = (now.Subtract(Me.m_lastTime).TotalSeconds / ((m_progressValue - m_lastValue) / 100)) * (100 - m_progressValue) / 100
					Dim ratio2 As Double = ((100 - m_progressValue) / 100) * ((now.Subtract(Me.m_startEstimateTime).TotalSeconds) / (m_progressValue / 100))
					' The average weighted 1:39 toward ratio2, rounded up to 5 s steps: with 14
					' and 14 the result is ceil(560/200)*5 = 15 seconds.
					Dim v As Double = (Math.Ceiling((ratio + ratio2 * 39) / 200) * 5)

					Try
						m_estimate = CInt(v)
					Catch ex As OverflowException
						m_estimate = Integer.MaxValue

					End Try


					updateProgressAndEstimate = True
				End If

				Me.m_lastValue = Me.m_progressValue
				Me.m_lastTime = now
				showProgressItem = True

			End If

			' Silent items never show progress.
			If (Not Me.Silent AndAlso Me.m_ProgressItem Is Nothing) Then
				If (now.Subtract(Me.m_startRequestTime).TotalSeconds >= 2 AndAlso m_estimate >= 5) Then
					Me.m_detectedLTA = True
					DetectedLongTermAction()
					updateProgressAndEstimate = True

				End If
			End If
			If (Me.m_ProgressItem IsNot Nothing) Then
				If (m_progressValue = 0) Then
					If (Me.m_direction = 0) Then
						Me.m_ProgressItem.ProgressColor = System.Drawing.Color.DarkGreen
						m_ProgressItem.TitleIcon = "filetransfer_up"
					Else
						Me.m_ProgressItem.ProgressColor = System.Drawing.Color.DarkBlue
						m_ProgressItem.TitleIcon = "filetransfer_down"
					End If
				End If
				If (showProgressItem) Then
					Me.m_ProgressItem.ProgressPercent = m_progressValue
				End If

				If (updateProgressAndEstimate) Then
					Dim ts As Double = Me.m_TotalSize
					Dim cp As Double = Me.m_CurrentPos
					Dim i As Integer = 0
					Dim uu() As String = {"B", "KB", "MB", "GB"}

					' Scales to the largest unit that keeps the total above 1, up to GB; for
					' example 3,500,000 bytes gives "…/3.3 MB".
					While (ts > 1024 AndAlso i < uu.GetUpperBound(0))
						i += 1
						ts = ts / 1024
						cp = cp / 1024
					End While
					m_cap = Format(cp, "#,##0.0") & "/" & Format(ts, "#,##0.0") & " " & uu(i)
					' An estimate that overflowed Int32 shows only the size text.
					If (m_estimate < Integer.MaxValue) Then
						Me.m_ProgressItem.ProgressText = m_cap & " (" & TimeSpan.FromSeconds(m_estimate).ToString & ")"
					Else
						Me.m_ProgressItem.ProgressText = m_cap
					End If
				End If
			End If
		End If
	End Sub

#End Region

	''' <summary>
	''' Recomputes each "_attachmentcount" property on the parent from its link rows and posts an
	''' update event for the parent.
	''' </summary>
	Private Sub UpdateParentAttachmentCount(ParentID As Long, dbs As OblaTec.BW2Browser.Database.DBScript)
		If (ParentID <> 0) Then
			' Determine the correct table and property by the BOI of the destactid
			Dim boi As OblaTec.BW2Browser.Infos.BusinessObjectInfo
			Dim pi As OblaTec.BW2Browser.Infos.PropertyInfo
			Dim counterTable As Hashtable
			Dim loopCount As Integer
			Dim updateSQLneeded As Boolean

			boi = Portal.ConfigurationInfo.BusinessObjectInfos.Item(Portal.GetItemBOID(ParentID))
			counterTable = New Hashtable
			' Maps each table to its ID property, so the UPDATE can filter by the parent's key in
			' that same table.
			For loopCount = 0 To boi.PropertyInfos.Count - 1
				pi = boi.PropertyInfos.Item(loopCount)
				If (pi.PropertyType = OblaTec.BW2Browser.Infos.PropertyInfo.PropertyTypeEnum.ID) Then
					counterTable.Item(pi.Table.ToLower(System.Globalization.CultureInfo.InvariantCulture)) = pi.Name
				End If
			Next

			For loopCount = 0 To boi.PropertyInfos.Count - 1
				pi = boi.PropertyInfos.Item(loopCount)
				' Only counter properties whose table has an ID property get updated.
				If (pi.Name.EndsWith("_attachmentcount", System.StringComparison.InvariantCultureIgnoreCase) AndAlso
					counterTable.ContainsKey(pi.Table.ToLower(Globalization.CultureInfo.InvariantCulture))) Then
					dbs.AddSQL("UPDATE " & pi.Table & " SET " & pi.Name & "=(SELECT COUNT(*) FROM terpDocumentsLinks WHERE DocumentLink_Item_ID=" & ParentID & ") WHERE " & CStr(counterTable.Item(pi.Table.ToLower(Globalization.CultureInfo.InvariantCulture))) & "=" & ParentID)
					updateSQLneeded = True
				End If
			Next
			' Business objects that do not allow server events get a local event instead.
			If updateSQLneeded Then
				If boi.AllowServerEventsCreateUpdateDelete Then
					Portal.PostServerEvent(dbs, ServerEventEnum.UpdateEvent, ParentID, boi.ID, Portal.User.ID, Long.MaxValue, "", "")
				Else
					Portal.PostLocalServerEvent(dbs, ServerEventEnum.UpdateEvent, ParentID, boi.ID, Portal.User.ID, Long.MaxValue, "", "")
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' Clears the read-only bit first, because cached copies are marked read-only and could not be
	''' deleted otherwise.
	''' </summary>
	Private Sub DeleteFile(path As String)
		If (File.Exists(path)) Then
			Dim fi As New FileInfo(path)

			fi.Attributes = fi.Attributes And (Not FileAttributes.ReadOnly)
			fi.Delete()
		End If
	End Sub

	''' <summary>
	''' Fills placeholders in a Word or Excel template and saves the result under a new GUID name in
	''' FileCopyRootPath; other types are only made writable, and on error the original path is
	''' returned.
	''' </summary>
	Public Shared Function CreateFile(BItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem, FileCopyRootPath As String, FileCopyPath As String, Optional Application As Object = Nothing, Optional AdditionalFields As Hashtable = Nothing, Optional ProgressBItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem = Nothing) As String
		Dim filename As String = FileCopyPath
		Dim fi As New FileInfo(FileCopyPath)
		Dim ErrorText As String = ""

		If (IsWordDocument(fi)) Then
			Dim t1 As Date
			Dim t2 As Date
			Dim wd As OblaTec.BW2Browser.Tools.OfficeIntegration.Word.Document = Nothing

			If (OblaTec.BW2Browser.Portal.LogGetTables) Then
				t1 = Date.Now
			End If
			Try
				If (ProgressBItem IsNot Nothing AndAlso ProgressBItem.ProgressBarVisible) Then
					ProgressBItem.ProgressBarText = BItem.GetCaptionByKey("OpenWord")
					ProgressBItem.ProgressBarPercent = 30
				End If
				' A caller can pass an open office application to reuse; .dot and .xlt templates
				' are opened with AccessMethod.Open instead of the default method.
				If (Application Is Nothing) Then
					If String.Compare(fi.Extension, ".dot", True) <> 0 Then
						wd = New OblaTec.BW2Browser.Tools.OfficeIntegration.Word.Document(BItem.Portal, FileCopyPath)
					Else
						wd = New OblaTec.BW2Browser.Tools.OfficeIntegration.Word.Document(BItem.Portal, FileCopyPath, OblaTec.BW2Browser.Tools.OfficeIntegration.AccessMethod.Open)
					End If

				Else
					If String.Compare(fi.Extension, ".dot", True) <> 0 Then
						wd = CType(Application, OblaTec.BW2Browser.Tools.OfficeIntegration.Word.Application).AddDocument(FileCopyPath)
					Else
						wd = CType(Application, OblaTec.BW2Browser.Tools.OfficeIntegration.Word.Application).AddDocument(FileCopyPath, OblaTec.BW2Browser.Tools.OfficeIntegration.AccessMethod.Open)
					End If
				End If
				If (ProgressBItem IsNot Nothing AndAlso ProgressBItem.ProgressBarVisible) Then
					ProgressBItem.ProgressBarText = BItem.GetCaptionByKey("ReplaceHolders")
					ProgressBItem.ProgressBarPercent = 70
				End If

				wd.ReplaceBW2PlaceHolders(BItem, "", AdditionalFields, Nothing)

				' .dotx and .docx are saved as .docx; other types reaching this branch, such as
				' .doc and .dot, are saved as .doc.
				If (String.Compare(fi.Extension, ".dotx", True) = 0 OrElse String.Compare(fi.Extension, ".docx", True) = 0) Then
					filename = FileCopyRootPath & System.Guid.NewGuid.ToString & ".docx"
				ElseIf (String.Compare(fi.Extension, ".dotm", True) = 0) Then
					filename = FileCopyRootPath & System.Guid.NewGuid.ToString & ".docm"
				Else
					filename = FileCopyRootPath & System.Guid.NewGuid.ToString & ".doc"
				End If
				FileTools.AssertPathExists(filename, True)

				wd.SaveAs(filename, OblaTec.BW2Browser.Tools.OfficeIntegration.Word.Document.SaveFormat.Document)

			Catch ex As Exception
				BItem.Portal.Trace.Log(ex, BItem)
				' Without Word a generic caption replaces the raw exception text.
				If (OblaTec.BW2Browser.Tools.OfficeIntegration.Word.Application.WordInstalled) Then
					ErrorText = ex.Message
				Else
					ErrorText = BItem.GetCaptionByKey("BW2FileCreationOfTemplateFailed")
				End If
			Finally
				If (wd IsNot Nothing) Then
					wd.Close(False)
					wd = Nothing
				End If
			End Try

			If (OblaTec.BW2Browser.Portal.LogGetTables) Then
				t2 = Date.Now
				BItem.Portal.Trace.LogTiming(Format(t2, "HH:mm:ss.ffff") & " ...... word document created", CInt(t2.Subtract(t1).TotalMilliseconds))
			End If
		ElseIf (IsExcelDocument(fi)) Then
			Dim wd As OblaTec.BW2Browser.Tools.OfficeIntegration.Excel.Workbook = Nothing

			Try
				If (ProgressBItem IsNot Nothing AndAlso ProgressBItem.ProgressBarVisible) Then
					ProgressBItem.ProgressBarText = BItem.GetCaptionByKey("OpenExcel")
					ProgressBItem.ProgressBarPercent = 30
				End If
				If (Application Is Nothing) Then
					If String.Compare(fi.Extension, ".xlt", True) <> 0 Then
						wd = New OblaTec.BW2Browser.Tools.OfficeIntegration.Excel.Workbook(BItem.Portal, FileCopyPath)
					Else
						wd = New OblaTec.BW2Browser.Tools.OfficeIntegration.Excel.Workbook(BItem.Portal, FileCopyPath, OblaTec.BW2Browser.Tools.OfficeIntegration.AccessMethod.Open)
					End If

				Else
					If String.Compare(fi.Extension, ".xlt", True) <> 0 Then
						wd = CType(Application, OblaTec.BW2Browser.Tools.OfficeIntegration.Excel.Application).AddBook(FileCopyPath)
					Else
						wd = CType(Application, OblaTec.BW2Browser.Tools.OfficeIntegration.Excel.Application).AddBook(FileCopyPath, OblaTec.BW2Browser.Tools.OfficeIntegration.AccessMethod.Open)
					End If
				End If
				If (ProgressBItem IsNot Nothing AndAlso ProgressBItem.ProgressBarVisible) Then
					ProgressBItem.ProgressBarText = BItem.GetCaptionByKey("ReplaceHolders")
					ProgressBItem.ProgressBarPercent = 70
				End If
				Dim i As Integer
				For i = 1 To wd.SheetCount
					wd.GetSheet(i).ReplaceBW2PlaceHolders(BItem, "", AdditionalFields)
				Next
				' Excel results are always saved with .xls.
				filename = FileCopyRootPath & System.Guid.NewGuid.ToString & ".xls"
				FileTools.AssertPathExists(filename, True)

				wd.SaveAs(filename)

			Catch ex As Exception
				BItem.Portal.Trace.Log(ex, BItem)
				If (OblaTec.BW2Browser.Tools.OfficeIntegration.Excel.Application.ExcelInstalled) Then
					ErrorText = ex.Message
				Else
					ErrorText = BItem.GetCaptionByKey("BW2FileCreationOfTemplateFailed")
				End If
			Finally
				If (wd IsNot Nothing) Then
					wd.Close(True)
					wd = Nothing
				End If
			End Try

		Else
			' Other types keep their original path; only a read-only attribute is cleared.
			Dim copyfi As New FileInfo(filename)

			If (copyfi.Attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
				copyfi.Attributes = copyfi.Attributes And Not FileAttributes.ReadOnly
			End If

		End If
		' After an error the template path is returned writable, so the caller still has a file to
		' work with.
		If (ErrorText <> "") Then
			BItem.MsgBox(ErrorText, "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
			filename = FileCopyPath
			Dim copyfi As New FileInfo(filename)

			If (copyfi.Attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
				copyfi.Attributes = copyfi.Attributes And Not FileAttributes.ReadOnly
			End If
		End If
		Return filename
	End Function

	''' <summary>
	''' Security is editable exactly when the item is not read-only.
	''' </summary>
	Private ReadOnly Property IsSecurityEditable As Boolean
		Get
			Return Not [ReadOnly]
		End Get
	End Property

	''' <summary>
	''' Security toolbar clicks are handled by SecuritySetting; anything it does not handle goes to
	''' the base class.
	''' </summary>
	Protected Overrides Sub OnMenuItemClick(Key As String, button As Windows.Forms.MouseButtons)
		If Not SecuritySetting.HandleSecuritySettingActionClick(Key, Me, IsSecurityEditable, "Document_Private_Dimension_ID", False, True) Then
			MyBase.OnMenuItemClick(Key, button)
		End If
	End Sub

#Region "Document ServerIntegration"
	''' <summary>
	''' Writes serial letter infos beside the file: Detached uses the stored data, rebuilding it
	''' when empty, and other active letters build it from the configuration XML and language.
	''' </summary>
	Private Sub CreateDocumentInfos(FileName As String)
		If (IsSerialLetter()) Then
			If (CLng(Me.Properties("Document_SerialLetter_Status_Dimension_ID").Value) = SerialLetterStatus.ID.Detached) Then
				Dim documentInfos As String = CStr(Me.Properties("Document_SerialLetter_Data").Value)
				If documentInfos = "" Then
					RefreshSerialLetterDataInternal()
					documentInfos = CStr(Me.Properties("Document_SerialLetter_Data").Value)
				End If
				serialLetterDocumentService.Value.WriteDocumentInfos(FileName, documentInfos)
			Else
				Dim language As Long = CLng(Me.Properties("Document_Language_Dimension_ID").Value)
				Dim XML As String = CStr(Me.Properties("Document_WordAutomationConfigurationXML").Value)
				' The async service call is waited for synchronously, so the infos exist before
				' the file is opened.
				serialLetterDocumentService.Value.CreateDocumentInfosAsync(Me.ID, FileName, XML, language).GetAwaiter().GetResult()
			End If
		End If
	End Sub

	''' <summary>
	''' Opens a serial letter through the office integration, links its document infos, then prints,
	''' shows or closes it by verb and mode; errors end up in a message box.
	''' </summary>
	Private Sub OpenSerialLetter(FilePath As String, Optional Application As Object = Nothing, Optional AdditionalFields As Hashtable = Nothing, Optional ProgressBItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem = Nothing, Optional Verb As String = "open")
		Dim ErrorText As String = ""
		Dim t1 As Date
		Dim t2 As Date
		Dim wd As OblaTec.BW2Browser.Tools.OfficeIntegration.Word.Document = Nothing

		If (OblaTec.BW2Browser.Portal.LogGetTables) Then
			t1 = Date.Now
		End If
		Try
			If (ProgressBItem IsNot Nothing AndAlso ProgressBItem.ProgressBarVisible) Then
				ProgressBItem.ProgressBarText = GetCaptionByKey("OpenWord")
				ProgressBItem.ProgressBarPercent = 30
			End If
			If (Application Is Nothing) Then
				wd = New OblaTec.BW2Browser.Tools.OfficeIntegration.Word.Document(Me.Portal, FilePath, OblaTec.BW2Browser.Tools.OfficeIntegration.AccessMethod.Open)
			Else
				wd = CType(Application, OblaTec.BW2Browser.Tools.OfficeIntegration.Word.Application).AddDocument(FilePath, OblaTec.BW2Browser.Tools.OfficeIntegration.AccessMethod.Open)
			End If

			If (ProgressBItem IsNot Nothing AndAlso ProgressBItem.ProgressBarVisible) Then
				ProgressBItem.ProgressBarText = GetCaptionByKey("ReplaceHolders")
				ProgressBItem.ProgressBarPercent = 70
			End If

			If IsSerialLetter() Then
				serialLetterDocumentService.Value.LinkDocumentInfos(wd, FilePath)
			End If

			' Checking out without opening closes the document straight away; printing prints and
			' closes it without saving.
			If Me.m_CheckOutWithoutOpen Then
				wd.Close(True)
				wd = Nothing
			ElseIf String.Equals(Verb, "print", StringComparison.InvariantCultureIgnoreCase) Then
				wd.Print(OblaTec.BW2Browser.Tools.OfficeIntegration.Word.Document.PrintRange.Document, "", "", "")
				wd.Close(False)
				wd = Nothing
			Else
				wd.Application.Show()
			End If
		Catch ex As Exception
			Portal.Trace.Log(ex, Me)
			If (OblaTec.BW2Browser.Tools.OfficeIntegration.Word.Application.WordInstalled) Then
				ErrorText = ex.Message
			Else
				ErrorText = GetCaptionByKey("BW2FileOpenFailed")
			End If
		Finally
			' After an error the document is closed without saving; otherwise only the wrapper is
			' released and the user's window stays open.
			If (wd IsNot Nothing) Then
				If (ErrorText <> "") Then
					wd.Close(False)
				Else
					wd.Release()
				End If

				wd = Nothing
			End If
		End Try

		If (OblaTec.BW2Browser.Portal.LogGetTables) Then
			t2 = Date.Now
			Portal.Trace.LogTiming(Format(t2, "HH:mm:ss.ffff") & " ...... word document created", CInt(t2.Subtract(t1).TotalMilliseconds))
		End If
		If (ErrorText <> "") Then
			Me.MsgBox(ErrorText, "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
		End If

	End Sub

	''' <summary>
	''' Rebuilds the merge data, writes it beside the checkout file and runs the mail merge on it;
	''' merge errors are only logged.
	''' </summary>
	Public Sub MergeSerialLetterData()
		RefreshSerialLetterDataInternal()
		serialLetterDocumentService.Value.WriteDocumentInfos(GetLocalCheckoutFileName(), CStr(Me.Properties("Document_SerialLetter_Data").Value))
		Dim t1 As Date
		Dim t2 As Date

		If (OblaTec.BW2Browser.Portal.LogGetTables) Then
			t1 = Date.Now
		End If
		Try
			Nortavex.DocumentServer.DocumentServer.PerformMailMerge(GetLocalCheckoutFileName(), m_SerialLetterName)
		Catch ex As Exception
			Portal.Trace.Log(ex, Me)
		End Try
		If (OblaTec.BW2Browser.Portal.LogGetTables) Then
			t2 = Date.Now
			Portal.Trace.LogTiming(Format(t2, "HH:mm:ss.ffff") & " ...... word document created", CInt(t2.Subtract(t1).TotalMilliseconds))
		End If
	End Sub
	Private Sub RefreshSerialLetterDataInternal()
		'Unlock first, so that old filling from Action State setting are kept and not overriden by empities from Property
		Properties("Document_SerialLetter_Data").ManagedValue = Nothing
		Properties("Document_SerialLetter_Data").ManagedValue = serialLetterDocumentService.Value.GetCreatedDocumentInfosAsync(Me.ID, GetLocalCheckoutFileName()).GetAwaiter().GetResult()
	End Sub

	''' <summary>
	''' Async form of RefreshSerialLetterDataInternal, using the refresh call of the service.
	''' </summary>
	<CallableAction(CallableActionMode.None)>
	Public Async Function RefreshSerialLetterData() As System.Threading.Tasks.Task
		Properties("Document_SerialLetter_Data").ManagedValue = Nothing
		Properties("Document_SerialLetter_Data").ManagedValue = Await serialLetterDocumentService.Value.RefreshSerialLetterDataAsync(Me.ID, GetLocalCheckoutFileName())
	End Function


#End Region
	''' <summary>
	''' Logs one protocol entry for the current user with the document's attachment and accounting
	''' flags.
	''' </summary>
	Protected Sub WriteDocumentProtocol(actionType As Nortavex.Business.CRM.Documents.DocumentActionType)
		Dim protocolLogService As IDocumentProtocolLogService = Nortavex.ContainerFactory.GetItem(Of IDocumentProtocolLogService)(Nothing)
		Dim protocoll As New DocumentProtocol
		protocoll.DocumentId = Document_ID
		protocoll.IsAttachment = IsAttachment
		protocoll.IsAccountingSourceDocument = Me.IsAccountingSourceDocument
		protocoll.DocumentActionType = actionType
		protocoll.UserId = Portal.User.ID
		protocolLogService.SaveLog(protocoll)

	End Sub

	''' <summary>
	''' Workflow helpers shared by the item and the action menus: permission context, action
	''' captions and execution, and menu trimming.
	''' </summary>
	Public Class DocumentWorkflowStatus

		''' <summary>
		''' Plain permission holder; the flags start False and are only raised or lowered by the
		''' code that fills them.
		''' </summary>
		Public Class WorkflowContext
			Public Portal As OblaTec.BW2Browser.Portal
			Public ItemID As Long
			Public BusinessObject As OblaTec.BW2Browser.Infos.BusinessObjectInfo
			Public OwnerID As Long
			Public SecurityTable As Table

			Private m_CanWrite As Boolean = False
			Private m_CanChangeProperties As Boolean = False
			Private m_CanRead As Boolean = False
			Private m_CanDelete As Boolean = False


			Public Function IsOwner() As Boolean
				Return (Me.OwnerID = Me.Portal.User.ID OrElse Portal.User.IsAdmin)
			End Function
			''' <summary>
			''' Needs Portal to be set; admins get every right, and otherwise read needs any row and
			''' write or delete need a GetRowIndex hit on the matching column.
			''' </summary>
			Public Sub SetSecurityTable(t As Table)
				Me.SecurityTable = t
				Dim isadmin As Boolean = Portal.User.IsAdmin

				Me.CanWrite = isadmin OrElse (Not Me.SecurityTable.GetRowIndex(1, "ItemSecuritySetting_CanWrite") < 0)
				Me.CanChangeProperties = isadmin OrElse Me.CanWrite
				Me.CanRead = isadmin OrElse (Me.SecurityTable.RowCount > 0)
				Me.CanDelete = isadmin OrElse (Not Me.SecurityTable.GetRowIndex(1, "ItemSecuritySetting_CanDelete") < 0)
			End Sub

			Public Property CanWrite As Boolean
				Get
					Return m_CanWrite
				End Get
				Set(Value As Boolean)
					m_CanWrite = Value
				End Set
			End Property
			Public Property CanChangeProperties As Boolean
				Get
					Return m_CanChangeProperties
				End Get
				Set(Value As Boolean)
					m_CanChangeProperties = Value
				End Set
			End Property
			Public Property CanRead As Boolean
				Get
					Return m_CanRead
				End Get
				Set(Value As Boolean)
					m_CanRead = Value
				End Set
			End Property
			Public Property CanDelete As Boolean
				Get
					Return m_CanDelete
				End Get
				Set(Value As Boolean)
					m_CanDelete = Value
				End Set
			End Property

		End Class

		''' <summary>
		''' Only the part before the first dot selects the caption, so "R.1" and "R" share
		''' "Document_Action_Caption_R".
		''' </summary>
		Public Shared Function GetActionCaptionKey(ActionCode As String) As String
			ActionCode = Split(ActionCode, ".")(0)
			Return "Document_Action_Caption_" & ActionCode
		End Function

		''' <summary>
		''' Applies a workflow action by its code letter; "R" restores from the recycle bin and
		''' saves and shows the item directly.
		''' </summary>
		Public Shared Sub ExecuteAction(ActionCode As String, item As OblaTec.BW2Browser.BusinessObjects.BusinessItem, dbs As OblaTec.BW2Browser.Database.DBScript, AdditionalInfo() As String)
			item.SetReadWrite()
			Dim portal As OblaTec.BW2Browser.Portal = item.Portal



			Dim version As String = CStr(item.Properties("Document_Version").Value)
			Dim revision = IncrementVersion(CStr(item.Properties("Document_Revision").Value), 1, 1)
			' The revision goes up unless the action starts with A, R, V or W.
			If "ARVW".IndexOf(ActionCode.Substring(0, 1)) < 0 Then
				item.Properties("Document_Revision").Value = revision
			End If

			Dim ID As Object = item.ID

			Select Case ActionCode
				Case "R"
					item.SetReadWrite()
					item.Properties("Document_RecycleBin").Value = False
					item.Properties("Document_RecycleBinDate").Value = Nothing
					item.Properties("Document_RecycleBin_User_ID").Value = Nothing
					item.Properties("Document_Modification_Date").Value = Date.Today
					item.Properties("Document_Modification_User_ID").Value = portal.User.ID
					item.Save()
					item.Show()
			End Select

			' Actions starting with A, Z or R are not added to the script; "R" has saved the item
			' already.
			If "AZR".IndexOf(ActionCode.Substring(0, 1)) < 0 Then
				item.SaveAndCloseToDBScript(dbs, False)
			End If
		End Sub


		''' <summary>
		''' Trims the action menu by recycle bin state, ownership, public security and attachment
		''' status, without opening the item.
		''' </summary>
		Public Shared Sub AddActionsMenu(sharedactions As OblaTec.BW2Browser.BusinessObjects.SharedActions, ItemID As Long, boi As OblaTec.BW2Browser.Infos.BusinessObjectInfo)
			If (ItemID <> 0) Then
				If sharedactions.CallingObject IsNot Nothing AndAlso TypeOf sharedactions.CallingObject Is OblaTec.BW2Browser.Controls.TreeGrid AndAlso CType(sharedactions.CallingObject, OblaTec.BW2Browser.Controls.TreeGrid).OpenItemReadOnly() Then
					RemoveMenuItem(sharedactions.MenuItem.FindMenuItem("CopyDocument"))
				End If

				Dim wc As New WorkflowContext()

				wc.Portal = boi.Portal
				wc.BusinessObject = boi
				wc.ItemID = ItemID
				wc.CanChangeProperties = True
				wc.CanDelete = True 'not used, set to true!!!!
				wc.CanRead = True
				wc.CanWrite = True

				wc.OwnerID = CLng(sharedactions.GetValueFromSource(ItemID, "Document_Personnel_ID"))
				' On a public document a user who is neither owner nor admin gets write and delete
				' rights from registry flags, and property rights follow write.
				If (wc.OwnerID <> boi.Portal.User.ID AndAlso CLng(sharedactions.GetValueFromSource(ItemID, "Document_Private_Dimension_ID")) = boi.Portal.GetItemIDbyGUID("48302ece-4264-4684-8d90-49e6558b5be6") AndAlso boi.Portal.User.IsAdmin = False) Then
					wc.CanWrite = boi.Portal.RegistryEntryBoolean("8909240a-1b89-4bb7-a7cc-bded35f29b26")
					wc.CanDelete = boi.Portal.RegistryEntryBoolean("f8b8f44c-12be-41a7-8f90-66f676554fd2")
					wc.CanChangeProperties = wc.CanWrite
				End If

				If CBool(sharedactions.GetValueFromSource(ItemID, "Document_IsAttachment")) Then
					wc.CanChangeProperties = False
				End If

				' A recycled document offers only the restore action.
				If (CBool(sharedactions.GetValueFromSource(ItemID, "Document_RecycleBin"))) Then
					sharedactions.MenuItem.Clear()
					sharedactions.AddActionToMenu(sharedactions.MenuItem, "RestoreFromRecycleBin", "RestoreFromRecycleBin", "RestoreFromRecycleBin", "", Nothing, OblaTec.BW2Browser.Infos.ActionInfo.ActionShowInToolbar.No, OblaTec.BW2Browser.Infos.ActionInfo.ControlActionAvailability.All)
					Exit Sub
				End If

				If Not wc.CanChangeProperties Then
					Dim mi As OblaTec.BW2Browser.Tools.MenuItem

					mi = sharedactions.MenuItem.FindMenuItem("propertychange")
					If mi IsNot Nothing Then mi.Remove()
					mi = sharedactions.MenuItem.FindMenuItem("DocumentAdditionalRelations")
					If mi IsNot Nothing Then mi.Remove()
				End If

				If Not wc.CanWrite Then
					Dim mi As OblaTec.BW2Browser.Tools.MenuItem

					mi = sharedactions.MenuItem.FindMenuItem("EditDocument")
					If (mi Is Nothing = False) Then
						mi.Remove()
					End If
					mi = sharedactions.MenuItem.FindMenuItem("CheckOutDocument")
					If (mi Is Nothing = False) Then
						mi.Remove()
					End If
				End If

				If Not wc.IsOwner AndAlso Not boi.Portal.User.IsAdmin() Then
					Dim mi As OblaTec.BW2Browser.Tools.MenuItem

					mi = sharedactions.MenuItem.FindMenuItem("SetSecurity")
					If mi IsNot Nothing Then mi.Remove()
				End If

			End If
		End Sub

		Private Shared Sub RemoveMenuItem(mi As OblaTec.BW2Browser.Tools.MenuItem)
			If (mi Is Nothing = False) Then
				mi.Remove()
			End If
		End Sub


	End Class

	''' <summary>
	''' Holds the three serial letter status dimensions as GUIDs and maps them to portal IDs on
	''' first use.
	''' </summary>
	Public Class SerialLetterStatus

		Private Shared m_ID As ID_Class

		''' <summary>
		''' Built on first access from Portal.CurrentInstance and kept for the life of the process.
		''' </summary>
		Public Shared ReadOnly Property ID As ID_Class
			<DebuggerStepThrough()>
			Get
				If (m_ID Is Nothing) Then
					m_ID = New ID_Class(OblaTec.BW2Browser.Portal.CurrentInstance, GetType(GUID))
				End If


				Return m_ID
			End Get
		End Property

		''' <summary>
		''' The field names must match those in ID_Class, because the mapping pairs them by name.
		''' </summary>
		Public Class GUID
			Public Shared Deactivated As String = "51b869e1-bcb9-4f98-beef-653e7f69172b"
			Public Shared Activated As String = "f08b8b99-037a-4428-b36b-974deb7f7ebc"
			Public Shared Detached As String = "b42c3633-c69e-4890-96ea-0819e33e0b1a"
		End Class

		Public Class ID_Class
			Public ReadOnly Deactivated As Long
			Public ReadOnly Activated As Long
			Public ReadOnly Detached As Long

			''' <summary>
			''' Uses reflection to copy each string GUID field of t into the same-named Long field,
			''' resolved to an item ID by the portal.
			''' </summary>
			Friend Sub New(p As OblaTec.BW2Browser.Portal, t As Type)
				Dim f() As System.Reflection.FieldInfo

				f = t.GetFields()
				For Each fi As System.Reflection.FieldInfo In f
					If fi.FieldType Is GetType(String) Then
						Dim pfi As System.Reflection.FieldInfo

						pfi = Me.GetType.GetField(fi.Name)
						If pfi IsNot Nothing Then
							pfi.SetValue(Me, p.GetItemIDbyGUID(CStr(fi.GetValue(Nothing))))
						End If
					End If
				Next
			End Sub
		End Class

	End Class
End Class
End Namespace
