' Defines the sales reminder (dunning note) document. Deleting a reminder lowers the reminder
' count of the documents it references. Amounts are locked once the reminder has been saved. The
' due date is recomputed from the document date and the payment condition. A released zero-amount
' reminder can be closed without clearing once all referenced documents are closed. Printing
' combines the reminder report with a payment-part report, and recipients are taken from the
' invoice-to account when one is set.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Global
Imports OblaTec.BW2Global.Collections
Imports Nortavex.Accounts.Common.Requests
Imports Nortavex.BusinessSuite.Sales
Imports Nortavex.Accounts.Search.Framework
Imports Nortavex.BusinessSuite.Purchases
Imports Nortavex.BusinessSuite.Documents
Imports System.Threading.Tasks
Imports Nortavex.BusinessSuite.Financials.Settings
Imports Nortavex.BusinessSuite.Financials.Debtors

Namespace Financials.Debtors

	Public Class SalesReminder
		Inherits OblaTec.BusinessSuite.Financials.Debtors.DebtorDocumentBase

		''' <summary>
		''' Shared delete hook. It calls the base class first and then appends SQL to the delete
		''' script. That SQL decrements SalesDocument_ReminderCount on each document linked by a
		''' reminder item with a nonzero count. For example, a document at count 2 drops to 1. Items
		''' whose count is 0 are skipped, so their documents are not decremented.
		''' </summary>
		Public Shared Sub OnDeleteItem(ByVal ItemID As Int64, ByVal BOI As BW2Browser.Infos.BusinessObjectInfo, ByVal DeleteInfo As BW2Browser.DeleteInfo)
			Tools.ReflectionInfo.InvokeBaseClass()
			DeleteInfo.AdditionalDBScript.AddSQL( _
							"UPDATE terpSalesDocuments SET SalesDocument_ReminderCount=SalesDocument_ReminderCount-1 WHERE SalesDocument_ID IN " & _
							"(SELECT SalesDocumentReminderItem_Related_SalesDocument_ID FROM terpSalesDocumentsRemindersItems WHERE SalesDocumentReminderItem_Reminder_SalesDocument_ID = " & ItemID & " AND SalesDocumentReminderItem_ReminderCount <> 0)")
		End Sub

		''' <summary>
		''' Exits early when the base class has already cancelled the change or SuppressSubRequests
		''' is set. Otherwise, any change to the item amount, total or tax on a saved reminder (ID
		''' not 0) throws. New reminders can still be edited freely.
		''' </summary>
		Protected Overrides Sub OnPropertyValidate(ByVal sender As BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
			MyBase.OnPropertyValidate(sender, NewValue, cancel)
			If cancel Then
				Return
			End If
			If Me.SuppressSubRequests Then
				Return
			End If
			If sender.Name = "SalesDocumentItem_Amount" OrElse sender.Name = "SalesDocument_AmountTotal" OrElse sender.Name = "SalesDocument_AmountTax" Then
				If ID <> 0 Then
					Throw New BusinessObjects.BW2InvalidDataException(sender, sender.FindControl(), New ArgumentException("It is not allowed to change amounts of an existing sales reminder"), "")
				End If
			End If
		End Sub

		''' <summary>
		''' A new document date recomputes the due date with the default call. A new payment
		''' condition recomputes it with True as the argument.
		''' </summary>
		Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
			MyBase.OnPropertyChanged(sender, OldValue)
			Select Case sender.Name
				Case "SalesDocument_Date"
					SetDateDue()
				Case "SalesDocument_PaymentCondition_ID"
					SetDateDue(True)
			End Select
		End Sub

		''' <summary>
		''' The due date is computed after the base defaults are in place, so it works from the
		''' defaulted property values.
		''' </summary>
		Protected Overrides Sub SetDefaultValues()
			MyBase.SetDefaultValues()
			SetDateDue()
		End Sub

		Protected Overrides Sub SetAutoNumberFilter()
			MyBase.SetAutoNumberFilter()
			properties("Runtime_AutoNumberFilter").ManagedValue = "SalesDocument_Number_Reminder"
		End Sub

		''' <summary>
		''' Closes the reminder without a clearing step. It throws InvalidOperationException unless
		''' the reminder is saved, has a total of exactly zero, is in Released status, and
		''' references no document outside Closed, Manually Closed or Deleted. Only after all checks
		''' pass does it set both statuses to closed, stamp today as the payment and clearing date,
		''' and call SaveAndClose.
		''' </summary>
		Public Sub CompleteWithoutClearing()
			If ID = 0 Then
				Throw New InvalidOperationException("Dunning note should not be new")
			End If
			If properties("SalesDocument_AmountTotal").ValueAsDecimal <> Decimal.Zero Then
				Throw New InvalidOperationException(String.Format("Dunning note [{0}] has total amount of [{1:f2}] and cannot be completed without clearing", SalesDocumentNumber, properties("SalesDocument_AmountTotal").ValueAsDecimal))
			End If
			If EditStatusId <> Nortavex.Business.Constants.Sales.Dimensions.EditStatusReleased.Id Then
				Throw New InvalidOperationException(String.Format("Dunning note [{0}] has status [{1}] and cannot be completed without clearing", SalesDocumentNumber, Portal.Cache.GetItemTextMedium(EditStatusId)))
			End If
			' Lists the numbers of referenced documents that are still open. For example, if one
			' of two referenced documents is number 1042 and still open, the reminder is refused
			' with 1042 in the message.
			Dim sql = String.Format("SELECT SalesDocument_Number
FROM terpSalesDocumentsRemindersItems
JOIN terpSalesDocuments ON SalesDocument_ID = SalesDocumentReminderItem_Related_SalesDocument_ID
WHERE SalesDocumentReminderItem_Reminder_SalesDocument_ID = {0}
AND SalesDocument_Edit_Status_Dimension_ID NOT IN ({1}, {2}, {3})",
						ID,
						Nortavex.Business.Constants.Sales.Dimensions.EditStatusClosed.Id,
						Nortavex.Business.Constants.Sales.Dimensions.EditStatusManuallyClosed.Id,
						Nortavex.Business.Constants.Sales.Dimensions.EditStatusDeleted.Id)
			Dim documentsNotClosed = Nortavex.BW2Client.Extensions.DataTableProviderHelper.GetTableRows(Portal.GetTable(sql)) _
										.Select(Function(r) r.AsInt32("SalesDocument_Number")) _
										.ToArray()
			If documentsNotClosed.Any() Then
				Throw New InvalidOperationException(String.Format("Dunning note [{0}] references open document(s) [{1}] and cannot be completed without clearing", Me.SalesDocumentNumber, String.Join(",", documentsNotClosed)))
			End If

			properties("SalesDocument_Edit_Status_Dimension_ID").ManagedValue = Nortavex.Business.Constants.Sales.Dimensions.EditStatusClosed.Id
			properties("SalesDocument_Status_Dimension_ID").ManagedValue = Nortavex.Business.Constants.Sales.Dimensions.DocumentStatusClosed.Id
			properties("SalesDocument_DatePayment").ManagedValue = Date.Today
			properties("SalesDocument_DateClearing").ManagedValue = Date.Today
			SaveAndClose()
		End Sub


		''' <summary>
		''' Prints only when GetPaymentPartReportId yields a report. The Using block disposes the
		''' report engine after printing.
		''' </summary>
		<CallableAction()> _
		Public Sub PrintESR()
			Dim relId = GetPaymentPartReportId()
			If relId <> 0 Then
				Using re As New OblaTec.BusinessSuite.Reports.ReportEngine(Me, relId, False, False)
					re.PrintReport(False, "", 1)
				End Using
			End If
		End Sub

		''' <summary>
		''' Both report IDs are resolved before anything prints, so the collective-reminder message
		''' from GetPaymentPartReportId appears first. Each report is then printed only if its ID is
		''' nonzero.
		''' </summary>
		<CallableAction()> _
		Public Sub PrintSalesReminderAndESR()
			Dim relId = GetDefaultReportID()
			Dim relId2 = GetPaymentPartReportId()
			If relId <> 0 Then
				Using re As New OblaTec.BusinessSuite.Reports.ReportEngine(Me, relId, False, False)
					re.PrintReport(False, "", 1)
				End Using
			End If
			If relId2 <> 0 Then
				Using re As New OblaTec.BusinessSuite.Reports.ReportEngine(Me, relId2, False, False)
					re.PrintReport(False, "", 1)
				End Using
			End If
		End Sub

		''' <summary>
		''' Returns 0 when there is no bank account, no deposit-slip report, or more than one
		''' reminder item. For example, three items make a collective reminder and give 0, with a
		''' message shown only in interactive sessions. With zero or one item, the deposit-slip
		''' report ID is returned.
		''' </summary>
		Public Overrides Function GetPaymentPartReportId() As Int64
			If properties("SalesDocument_BankAccount_ID").ValueAsInt64 = 0 Then
				Return 0
			End If
			Dim relId = properties("SalesDocument_DepSlip_Report_ID").ValueAsInt64
			If relId = 0 Then
				Return 0
			End If

			Dim countSelectSql = "SELECT COUNT(*) FROM terpSalesDocumentsRemindersItems WHERE SalesDocumentReminderItem_Reminder_SalesDocument_ID = " & ID
			Dim remindersCount = CInt(GetSQLValue(countSelectSql))
			If remindersCount > 1 Then
				If Portal.Application.Interactive Then
					MsgBox("CollectiveReminders.NoPaymentSlip", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
				End If
				Return 0
			End If

			Return relId
		End Function

		''' <summary>
		''' A set invoice-to account takes precedence. It is resolved with contact 0 together with
		''' this document's company site and BOID, and only otherwise does the base recipient apply.
		''' </summary>
		Public Overrides Function GetDefaultRecipientMailingAddress() As String
			If Not properties("SalesDocument_AddressInvoiceTo_Account_ID").IsEmpty Then
				Return SalesPurchaseBase.Documents.DocumentRecipientLoader.GetDefaultRecipientMailingAddress(Portal, properties("SalesDocument_AddressInvoiceTo_Account_ID").ValueAsInt64, 0, Me.CompanySiteId, Me.UniqueId.Boid)
			Else
				Return MyBase.GetDefaultRecipientMailingAddress()
			End If
		End Function

		''' <summary>
		''' Uses the invoice-to account with no contact when one is set, and otherwise the
		''' document's own account and contact. Both branches resolve the recipient as for the
		''' Invoice object type.
		''' </summary>
		Public Overrides Async Function GetDefaultEmailRecipient() As Threading.Tasks.Task(Of SalesPurchaseBase.Documents.DocumentRecipientData)
			If Not properties("SalesDocument_AddressInvoiceTo_Account_ID").IsEmpty Then
				Return Await SalesPurchaseBase.Documents.DocumentRecipientLoader.GetDefaultEmailRecipientAsync(Portal, properties("SalesDocument_AddressInvoiceTo_Account_ID").ValueAsInt64, 0, Nortavex.Business.Constants.Sales.Objects.Invoice.Id)
			Else
				Return Await SalesPurchaseBase.Documents.DocumentRecipientLoader.GetDefaultEmailRecipientAsync(Portal, AccountId, AccountContactId, Nortavex.Business.Constants.Sales.Objects.Invoice.Id)
			End If
		End Function


	End Class

End Namespace
