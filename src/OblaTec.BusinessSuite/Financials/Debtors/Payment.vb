' Defines the debtor payment document. It rounds the entered total to the accounting precision of
' its currency. It copies header amounts into the item amount fields. On save, it pushes its
' company, site, account and contact onto every sales document whose base item is this payment,
' and it posts update events for those documents. Shared factory functions build an unsaved
' payment either from explicit values or from an existing sales document. Callable actions switch
' the edit status and save.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Global

Imports Nortavex.Business
Imports Nortavex.Accounts.Common.Requests
Imports Nortavex.BusinessSuite.Sales
Imports Nortavex.Accounts.Search.Framework
Imports Nortavex.BusinessSuite.Purchases
Imports Nortavex.BusinessSuite.Documents
Imports Nortavex.Shared
Imports Nortavex.BusinessSuite.Financials.Settings

Namespace Financials.Debtors

	Public Class Payment
		Inherits OblaTec.BusinessSuite.Financials.Debtors.DebtorDocumentBase


		''' <summary>
		''' Only a nonzero total is rounded, so 0 passes through untouched. The rounded Value
		''' replaces NewValue only when the calculator reports a nonzero Difference, so an amount
		''' that is already rounded keeps its original object.
		''' </summary>
		Protected Overrides Sub OnPropertyValidate(ByVal sender As BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
			MyBase.OnPropertyValidate(sender, NewValue, cancel)
			Dim bpName As String = sender.Name
			If bpName = "SalesDocument_AmountTotal" Then
				Dim val As Decimal = NewValue
				If val <> 0 Then
					' A document with no currency yet (CurrencyId 0) is rounded with the base
					' currency's rules rather than failing on an unknown currency.
					Dim rounding = CurrencyCalculatorFactory.Instance.RoundAccountingAmount(val, If(Me.CurrencyId = 0, CurrencyCalculatorFactory.Instance.BaseCurrency.Id, Me.CurrencyId))
					If rounding.Difference <> 0 Then
						NewValue = rounding.Value
					End If
				End If
			End If
		End Sub


		''' <summary>
		''' Keeps the item amounts in step with the header. A new total becomes the item amount, and
		''' a new tax becomes the item tax. When SalesDocumentItem_AmountFAC is changed to 0, the
		''' item amount falls back to the header total, but only if that total is positive. For
		''' example, with a total of 250, setting the FAC amount to 0 sets the item amount to 250.
		''' With a total of 0 or less, the item amount is left as it was.
		''' </summary>
		Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
			MyBase.OnPropertyChanged(sender, OldValue)
			Dim bpName As String = sender.Name
			If bpName = "SalesDocument_AmountTotal" OrElse bpName = "SalesDocument_AmountTax" OrElse bpName = "SalesDocumentItem_AmountFAC" Then
				If bpName = "SalesDocument_AmountTotal" Then
					Me.Properties("SalesDocumentItem_Amount").ManagedValue = CType(sender.Value, Decimal)
				ElseIf bpName = "SalesDocument_AmountTax" Then
					Me.Properties("SalesDocumentItem_AmountTax").ManagedValue = CType(sender.Value, Decimal)
				Else
					Dim amt As Decimal = Me.Properties("SalesDocument_AmountTotal").Value
					If CType(sender.Value, Decimal) = 0 Then
						If amt > 0 Then
							Me.Properties("SalesDocumentItem_Amount").ManagedValue = amt
						End If
					End If
				End If
			End If
		End Sub


		''' <summary>
		''' Runs the base filter first and then overrides the filter value, so payments draw their
		''' numbers from the payment number series.
		''' </summary>
		Protected Overrides Sub SetAutoNumberFilter()
			MyBase.SetAutoNumberFilter()
			properties("Runtime_AutoNumberFilter").ManagedValue = "SalesDocument_Number_Payment"
		End Sub


		''' <summary>
		''' Adds statements after the base save script. The Charges select must come first, because
		''' the UPDATE and the server event refer to its rows through the [{ResultSet.Charges...}]
		''' placeholders. Nothing is added while the payment has no ID.
		''' </summary>
		Protected Overrides Sub OnSaveInternal(ByVal dbs As Database.DBScript, ByVal propertyResolver As Hashtable)
			MyBase.OnSaveInternal(dbs, propertyResolver)
			If Me.ID <> 0 Then
				dbs.AddSelect("Charges", "SELECT SalesDocument_ID, SalesDocument_BOID FROM terpSalesDocuments WHERE SalesDocument_BaseItem_SalesDocument_ID=" & Me.ID.ToString)
				' The contact column is written only when the payment has a nonzero contact. A
				' payment without a contact therefore leaves the existing contacts on the
				' dependent documents as they are, while company, site and account are always
				' overwritten.
				If CType(properties("SalesDocument_AccountContact_ID").Value, Int64) <> 0 Then
					dbs.AddSQL("UPDATE terpSalesDocuments SET SalesDocument_Company_ID=" & CType(properties("SalesDocument_Company_ID").Value, Int64).ToString & _
							   ", SalesDocument_CompanySite_ID=" & CType(properties("SalesDocument_CompanySite_ID").Value, Int64).ToString & _
							   ", SalesDocument_Account_ID=" & CType(properties("SalesDocument_Account_ID").Value, Int64).ToString & _
							   ", SalesDocument_AccountContact_ID=" & CType(properties("SalesDocument_AccountContact_ID").Value, Int64).ToString & _
							   " WHERE SalesDocument_ID=[{ResultSet.Charges.SalesDocument_ID}]")
				Else
					dbs.AddSQL("UPDATE terpSalesDocuments SET SalesDocument_Company_ID=" & CType(properties("SalesDocument_Company_ID").Value, Int64).ToString & _
							   ", SalesDocument_CompanySite_ID=" & CType(properties("SalesDocument_CompanySite_ID").Value, Int64).ToString & _
							   ", SalesDocument_Account_ID=" & CType(properties("SalesDocument_Account_ID").Value, Int64).ToString & _
							   " WHERE SalesDocument_ID=[{ResultSet.Charges.SalesDocument_ID}]")
				End If
				' Raises an update event for each dependent document found by the Charges select,
				' using that document's ID and BOID placeholders, so listeners learn of the
				' changed company and account values.
				Portal.PostServerEvent(dbs, ServerEventEnum.UpdateEvent, "[{ResultSet.Charges.SalesDocument_ID}]", "[{ResultSet.Charges.SalesDocument_BOID}]", Int64.MaxValue, Int64.MaxValue, "", "")
			End If
		End Sub


		''' <summary>
		''' Opens the account search with a filter that leaves out the current account, so the user
		''' cannot pick the account already set. A returned ID of 0 leaves SalesDocument_Account_ID
		''' unchanged, and any other ID becomes the new account.
		''' </summary>
		<CallableAction()> _
		Public Sub ChangeAddress()
			Dim bp As BusinessProperty = Me.Properties("SalesDocument_Account_ID")
			Dim guid As String = Nortavex.Business.Constants.RuleSets.RuleSet_Account_SearchItem.Guid
			Dim ID As Int64 = 0
			Dim filter As String = "Account_ID <>" & CType(bp.Value, Int64).ToString
			Dim options As String = ""
			Dim oldId As Int64 = Me.Browse(guid, ID, filter, options)
			If oldId <> 0 Then
				bp.ManagedValue = oldId
			End If
		End Sub


		''' <summary>
		''' The status is assigned before Save so that Released is what gets stored. SetReadOnly
		''' runs only after the save has completed.
		''' </summary>
		<CallableAction()> _
		Public Sub SetEditStatusReleased()
			Me.Properties("SalesDocument_Edit_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.DocumentEditStatus.ID.Released
			Me.Save()
			Me.SetReadOnly()
		End Sub

		''' <summary>
		''' The OnBeforeSetEditableStatus hook runs before anything is changed. The sequence then
		''' mirrors SetEditStatusReleased: assign the status, save, and call SetReadOnly.
		''' </summary>
		<CallableAction()> _
		Public Sub SetEditStatusInProcess()
			OnBeforeSetEditableStatus()
			'   Make sure user can set document to In Process
			Me.ReadOnly = False
			Me.Properties("SalesDocument_Edit_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.DocumentEditStatus.ID.Editing
			Me.Save()
			Me.SetReadOnly()
		End Sub

		''' <summary>
		''' Builds a new payment item from the given values and returns it without saving it. Any
		''' exception is logged against sender and Nothing is returned, so callers must check for
		''' Nothing.
		''' </summary>
		Public Shared Function CreatePayment(CompanyId As Int64, _
											 CompanySiteId As Int64, _
											 AccountId As Int64, _
											 AccountContactId As Int64, _
											 CurrencyId As Int64, _
											 CurrencyRate As Decimal, _
											 ProjectId As Int64, _
											 BankAccountId As Int64, _
											 FinancialAccountId As Int64, _
											 RelationGuid As String, _
											 DebtorRelationGuid As String, _
											 Amount As Decimal, _
											 PersonnelId As Int64, _
											 DocumentDate As Date, _
											 sender As BusinessItem) As BusinessItem
			Try
				Dim doc As BusinessItem = Portal.CurrentInstance.CreateItem(Nortavex.Business.Constants.Sales.Objects.Payment.Guid, True)
				doc.Properties("SalesDocument_Company_ID").Value = CompanyId
				doc.Properties("SalesDocument_CompanySite_ID").Value = CompanySiteId
				doc.Properties("SalesDocument_Account_ID").Value = AccountId
				doc.Properties("SalesDocument_AccountContact_ID").Value = AccountContactId
				doc.Properties("SalesDocument_Currency_ID").Value = CurrencyId
				doc.Properties("SalesDocument_Project_ID").Value = ProjectId
				doc.Properties("SalesDocument_BankAccount_ID").Value = BankAccountId
				doc.Properties("SalesDocument_FinancialAccount_ID").Value = FinancialAccountId
				doc.Properties("SalesDocument_RelationGuid").Value = RelationGuid
				doc.Properties("SalesDocument_DebtorRelationGuid").Value = DebtorRelationGuid
				doc.Properties("SalesDocument_AmountTotal").ManagedValue = Amount
				doc.Properties("SalesDocument_Personnel_ID").Value = PersonnelId
				doc.Properties("SalesDocument_Date").Value = DocumentDate
				doc.Properties("SalesDocument_CurrencyRate").Value = CurrencyRate

				Return doc
			Catch ex As Exception
				Portal.CurrentInstance.Trace.Log(ex, sender)
			End Try
			Return Nothing
		End Function

		''' <summary>
		''' Returns Nothing for a DocumentID of 0, or when the query does not return exactly one
		''' row. The status exception thrown for Closed or Deleted sources is caught by the Catch
		''' below, logged, and likewise turned into a Nothing result.
		''' </summary>
		Public Shared Function CreatePaymentFromSalesDocument(DocumentID As Int64, sender As BusinessItem) As BusinessItem
			Try
				If DocumentID = 0 Then
					Return Nothing
				End If
				Dim tbl = sender.Portal.GetTable("SELECT * FROM terpSalesDocuments WHERE SalesDocument_ID=" & CStr(DocumentID))
				If tbl.RowCount <> 1 Then
					Return Nothing
				End If

				Dim editStatus = tbl.GetValueAsInt64(0, "SalesDocument_Edit_Status_Dimension_ID")
				If editStatus = Nortavex.Business.Constants.Sales.Dimensions.EditStatusClosed.Id OrElse editStatus = Nortavex.Business.Constants.Sales.Dimensions.EditStatusDeleted.Id Then
					Throw New Nortavex.LocalizableException("NewDocumentWrongStatus", "Can not create new document from the document in this status.")
				End If

				Dim companyId As Int64 = tbl.GetValue("SalesDocument_Company_ID")
				Dim CompanySiteId As Int64 = tbl.GetValue("SalesDocument_CompanySite_ID")
				Dim accountId As Int64 = tbl.GetValue("SalesDocument_Account_ID")
				Dim accountContactId As Int64 = tbl.GetValue("SalesDocument_AccountContact_ID")
				Dim currencyId As Int64 = tbl.GetValue("SalesDocument_Currency_ID")
				Dim projectId As Int64 = tbl.GetValue("SalesDocument_Project_ID")
				Dim bankAccountId As Int64 = tbl.GetValue("SalesDocument_BankAccount_ID")
				Dim financialAccountId As Int64 = tbl.GetValue("SalesDocument_FinancialAccount_ID")
				Dim relationGuid As String = tbl.GetValue("SalesDocument_RelationGuid")
				Dim debtorRelationGuid As String = tbl.GetValue("SalesDocument_DebtorRelationGuid")
				Dim totalAmount As Decimal = tbl.GetValue("SalesDocument_AmountTotal")
				' Personnel and date are not copied from the source document. They come from the
				' current user and today's date.
				Dim personnelId = sender.Portal.User.ID
				Dim documentDate = Date.Today
				' A bank account that only allows payments created from account statements is
				' dropped, so the new payment starts without a bank account.
				If bankAccountId <> 0 AndAlso SalesPurchaseBase.Documents.BankAccountRestrictions.AllowCreatingFromAccountStatementOnly(sender.Portal, Nortavex.Business.Constants.Sales.Objects.Payment.Id, bankAccountId) Then
					bankAccountId = 0
				End If
				' The exchange rate is fetched fresh for this currency and company rather than
				' copied from the source document's stored rate.
				Dim exchangeRate = CurrencyCalculatorFactory.Instance.GetExchangeRate(currencyId, companyId)

				Return CreatePayment(companyId, CompanySiteId, accountId, accountContactId, currencyId, exchangeRate, projectId, bankAccountId, financialAccountId, relationGuid, _
									 debtorRelationGuid, totalAmount, personnelId, documentDate, sender)

			Catch ex As Exception
				Portal.CurrentInstance.Trace.Log(ex, sender)
			End Try
			Return Nothing
		End Function


		''' <summary>
		''' The base condition is wrapped in parentheses so that any OR inside it cannot combine
		''' with the appended AND clauses.
		''' </summary>
		Protected Overrides Function GetBankAccountUserValidationRuleSql() As String
			Return "(" & MyBase.GetBankAccountUserValidationRuleSql() & _
				   ") AND BankAccount_ImportStatementCreditTransactions = 0 AND BankAccount_ImportAccountStatements = 0" 'we don't want other users to be able to choose these account, as it will result in a warning cause financial statement transactions may be coming in later
		End Function

		''' <summary>
		''' Returning True allows payments to be linked to a financial statement.
		''' </summary>
		Protected Overrides Function CanBeLinkedToFinancialStatement() As Boolean
			Return True
		End Function

	End Class

End Namespace
