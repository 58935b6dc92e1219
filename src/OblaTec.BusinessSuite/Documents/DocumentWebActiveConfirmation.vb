' Shared helpers that ask the user to confirm changes to documents that may be visible on the web
' for accounts. Each returns a Boolean that the caller uses to decide whether to go on.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports Nortavex
Imports Nortavex.Business
Imports Nortavex.BW2Client.Extensions

Namespace Documents
	Public Class DocumentWebActiveConfirmation

		''' <summary>
		''' Finds the account items linked to the document and names them in the question, or uses
		''' the all-accounts message when there are none. The default answer is No. The function
		''' returns True only when the answer is No, and False for any other answer.
		''' </summary>
		Public Shared Function GetDocumentConfirmation(documentId As Long, callingObject As BusinessItem) As Boolean
			Dim portal As Portal = callingObject.Portal
			Dim docs As IReadOnlyList(Of Long) = portal.GetTableNoCacheUpdate($"SELECT DocumentLink_Item_ID
FROM terpDocumentsLinks
JOIN tbw2Items ON Item_ID = DocumentLink_Item_ID
WHERE DocumentLink_Document_ID = {documentId} AND Item_BOID = {Nortavex.Business.Constants.Accounts.Objects.Account.Id}").GetTableRows().Select(Function(r) r.AsInt64("DocumentLink_Item_ID")).ToList()

			Dim m As LocalizableMessage
			If docs.Any Then
				m = New LocalizableMessage("DocumentIsAvailableInWebForAccountsConfirmation")
				' The account texts are joined with a comma and a space, e.g. two accounts give A,
				' B.
				m.SetString("accounts", String.Join(", ", docs.Select(Function(accountId) portal.Cache.GetItemTextMedium(accountId))))
			Else
				m = New LocalizableMessage("DocumentIsAvailableInWebForAllAccountsConfirmation")
			End If

			If callingObject.Ask(Of OblaTec.BW2Browser.IInteractive)(YesNoResult.No, LocalizableMessageTranslator.Translate(m), "Prime", True, Nothing, Nothing) <> YesNoResult.No Then
				Return False
			End If
			Return True
		End Function

		''' <summary>
		''' Asks only when IsvNextIntegrationActive is set and the link item is an account; in every
		''' other case it returns True without a prompt. Otherwise True means the user chose Ok.
		''' </summary>
		Public Shared Function GetDocumentLinkDeleteConfirmation(portal As Portal, linkItemBoid As Long) As Boolean
			If Not portal.IsvNextIntegrationActive Then
				Return True
			ElseIf linkItemBoid <> Nortavex.Business.Constants.Accounts.Objects.Account.Id Then
				Return True
			End If

			Return portal.Application.StartItem.Ask(Of OblaTec.BW2Browser.IInteractive)(OkCancelResult.Ok, "DocumentIsAvailableInWebDocumentLinkAccountChangeConfirmation", "Prime", False, Nothing, Nothing) = OkCancelResult.Ok
		End Function

		''' <summary>
		''' Returns True without a prompt for document ID 0, an inactive integration, a non-account
		''' item or a document whose Document_Web_Active is false. Otherwise it asks and returns
		''' True only on Ok.
		''' </summary>
		Public Shared Function GetDocumentLinkCreateConfirmation(portal As Portal, linkDocumentId As Long, linkItemBoid As Long) As Boolean
			If linkDocumentId = 0 Then
				Return True
			ElseIf Not portal.IsvNextIntegrationActive Then
				Return True
			ElseIf linkItemBoid <> Nortavex.Business.Constants.Accounts.Objects.Account.Id Then
				Return True
			End If

			Dim sql As String = $"SELECT Document_Web_Active
FROM terpDocuments
WHERE Document_ID = {linkDocumentId}"
			Dim documentsWebActive As Boolean = CBool(portal.GetSQLValue(sql))
			If Not documentsWebActive Then
				Return True
			End If

			Return portal.Application.StartItem.Ask(Of OblaTec.BW2Browser.IInteractive)(OkCancelResult.Ok, "DocumentIsAvailableInWebDocumentLinkAccountChangeConfirmation", "Prime", False, Nothing, Nothing) = OkCancelResult.Ok
		End Function
	End Class

End Namespace
