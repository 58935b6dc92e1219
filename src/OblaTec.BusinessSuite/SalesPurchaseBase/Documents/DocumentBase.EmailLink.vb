' Starts a background task that emails a document as a web link. It also loads a document's
' default email recipient. The shared action and the overridable lookup both identify the document
' by its UniqueId.
Option Strict Off
Option Explicit On
Option Infer Off

Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Kernel
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global

Imports Nortavex.ContainerFactory
Imports Nortavex.Business.Finance.PostingPeriod
Imports Nortavex.BW2Client.Extensions
Imports Nortavex.Shared

Namespace SalesPurchaseBase.Documents
	Partial Public MustInherit Class DocumentBase
		Inherits BusinessSuiteBase

		<CallableAction(CallableActionMode.SharedAction)>
		Public Shared Async Sub SendAsLinkByEmailService(ByVal aci As ActionCallerInfo)
			' Each document the action runs for gets its email service looked up by UniqueId, and
			' that service builds a WebLink email for that same document.
			RunAsBackgroundProcessAsync(aci, Async Function(document As DocumentBase) As Task
												 Await Nortavex.Business.Common.ItemEmails.BusinessItemEmailServiceSelector.TryGetService(document.UniqueId).CreateEmailAccordingToMode(New Nortavex.Business.Common.ItemEmails.BusinessItemEmailCommand() With {.EmailType = Nortavex.Business.Common.ItemEmails.BusinessItemEmailType.WebLink, .UniqueId = document.UniqueId})
											 End Function)
		End Sub

		''' <summary>
		''' Derived documents may override this. The base version passes the portal, account,
		''' contact and business object ID to the recipient loader.
		''' </summary>
		Public Overridable Async Function GetDefaultEmailRecipient() As Task(Of DocumentRecipientData)
			Return Await DocumentRecipientLoader.GetDefaultEmailRecipientAsync(Portal, AccountId, AccountContactId, UniqueId.Boid)
		End Function

	End Class
End Namespace
