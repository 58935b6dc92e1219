' Clears a set of released debtor sales documents against each other by queuing every step into
' one DBScript that runs as a single transaction. ClearDocuments loads the documents and works out
' the clearing date. It then calls CompletePayment to lock, check, close and unlock them under a
' shared clearing relation guid. When a residual balance is given, it also calls
' CreateAdditionalRevenueOrPaymentReduction to book that balance as extra documents. Last it calls
' CreateExchangeRateProfitLossDocuments for foreign-currency clearings. Later steps read earlier
' result sets by name (saldo, saldo_<account>), so the queuing order matters, and nothing reaches
' the database until Execute.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports OblaTec.BusinessSuite.Sales.Documents
Imports OblaTec.BusinessSuite.SalesPurchaseBase
Imports Nortavex.Business
Imports Nortavex.Business.Finance.Clearing

Namespace Financials.Debtors

	''' <summary>
	''' Implements IDebtorClearingService on top of ClearingPaymentMethods; the undo operations are
	''' delegated to the base class with sales-specific arguments.
	''' </summary>
	Public Class DebtorClearingPaymentMethods
		Inherits ClearingPaymentMethods
		Implements IDebtorClearingService

		''' <summary>
		''' Pairs a sales document ID with its business object ID; CompletePayment needs both for
		''' write mutations and server events.
		''' </summary>
		Public Class ClearingDocumentInfo
			Public Id As Long
			Public BoId As Long

			Public Sub New(Id As Long, BoId As Long)
				Me.Id = Id
				Me.BoId = BoId
			End Sub
		End Class

		Public Sub New(portal As OblaTec.BW2Browser.Portal)
			MyBase.New(portal)
		End Sub

		''' <summary>
		''' Clears without a residual, so CompletePayment runs its zero-balance check and the
		''' selected documents must net to exactly zero.
		''' </summary>
		Public Sub ClearDocuments(parameters As ClearingParameters) Implements IDebtorClearingService.ClearDocuments
			ClearDocuments(parameters, Nothing)
		End Sub

		''' <summary>
		''' With a balance, the difference is booked as generated documents that carry the same
		''' relation guid, and the zero check then runs over the whole relation instead of the
		''' original selection.
		''' </summary>
		Public Sub ClearDocuments(parameters As ClearingParameters, balance As OpenBalance) Implements IDebtorClearingService.ClearDocuments
			AssertParametersAreValid(parameters)

			' Loads exactly the columns the later steps require: ID and BOID for CompletePayment,
			' financial account for the exchange-rate step, and date for the clearing-date
			' calculation.
			Dim tbDocuments = Portal.GetTable(String.Format("SELECT SalesDocument_ID, SalesDocument_BOID
, SalesDocument_FinancialAccount_ID, SalesDocument_Date
FROM terpSalesDocuments
WHERE SalesDocument_ID IN ({0})", String.Join(",", parameters.DocumentIds)))

			' The GetEarliestPossibleClearingDate override below tells the base class to read
			' SalesDocument_Date from this table.
			Dim clearingDate = GetClearingDate(parameters.ClearingDate, tbDocuments)

			Using dbs = Portal.CreateDBScript
				' Every command, check and select queued below belongs to this one transaction, so
				' a failing check leaves none of the updates or new documents behind.
				dbs.AddBeginTransaction()
				dbs.AddCommitAllTransactionsOnExecute()

				If balance Is Nothing Then
					CompletePayment(dbs, parameters.CompanyId, parameters.CompanySiteId, parameters.AccountId,
								parameters.CurrencyId, parameters.ClearingRelationGuid,
								clearingDate, tbDocuments, True)
				Else
					' checkZeroBalance is False here because the original documents are expected
					' to be off by balance.Amount until the generated documents are added.
					CompletePayment(dbs, parameters.CompanyId, parameters.CompanySiteId, parameters.AccountId,
					                parameters.CurrencyId, parameters.ClearingRelationGuid,
					                clearingDate, tbDocuments, False)

					' This must be queued after CompletePayment, because the saldo check below
					' finds the original documents only through the relation guid that
					' CompletePayment writes.
					CreateAdditionalRevenueOrPaymentReduction(dbs, parameters.DocumentIds, parameters.ClearingRelationGuid,
															  clearingDate, balance.Amount, balance.BookOnFinancialAccountId, balance.BookingText,
															  balance.CommonTaxcodeId)

					dbs.AddMark("DebtorClearing.NonZeroBalance")
					' Sums over every document with this relation guid, including the ones just
					' generated, so the generated amounts must cancel the difference exactly;
					' rounding in the split is therefore absorbed there.
					dbs.AddSelect("additionalRevenueOrPaymentReductionSaldo",
						ReplaceSQL("SELECT COALESCE(SUM(CASE WHEN [{SQLTemplate.SalesDocuments.WhereDebtorsOpenDebtorsPositiveSaldo}] THEN SalesDocument_AmountTotal WHEN [{SQLTemplate.SalesDocuments.WhereDebtorsOpenDebtorsNegativeSaldo}] THEN -SalesDocument_AmountTotal ELSE 0 END),0) AS value FROM terpSalesDocuments WHERE SalesDocument_DebtorRelationGuid = " _
						& CDBStr(parameters.ClearingRelationGuid), True))
					dbs.AddCheck(CheckType.Empty, "SELECT 1 WHERE [{ResultSet.additionalRevenueOrPaymentReductionSaldo.value}] <> 0")


				End If

				' Runs in both branches and after the relation guid is written, since its saldo
				' queries select documents by SalesDocument_DebtorRelationGuid.
				CreateExchangeRateProfitLossDocuments(dbs, parameters.CompanyId, parameters.CompanySiteId, parameters.AccountId, parameters.CurrencyId, parameters.ClearingRelationGuid, clearingDate, tbDocuments)

				dbs.Execute()
			End Using
		End Sub

		''' <summary>
		''' Supplies the sales date column name to the base implementation.
		''' </summary>
		Public Overrides Function GetEarliestPossibleClearingDate(tbDocuments As Tools.Table) As Date
			Return GetEarliestPossibleClearingDate(tbDocuments, "SalesDocument_Date")
		End Function

		''' <summary>
		''' Converts the table into ClearingDocumentInfo entries and delegates; an empty table is
		''' rejected the same way as Nothing, with ArgumentNullException.
		''' </summary>
		Public Sub CompletePayment(dbs As DBScript, companyID As Long, companySiteID As Long, AccountID As Long, currencyID As Long, clearingGuid As String, paymentDate As Date, tbDocuments As Tools.Table, checkZeroBalance As Boolean, Optional ignoreLocks As Boolean = False)
			If tbDocuments Is Nothing OrElse tbDocuments.RowCount = 0 Then
				Throw New ArgumentNullException("Debtor clearing requires a non-empty table of sales documents as a parameter")
			End If

			If (Not tbDocuments.Columns.Exists("SalesDocument_ID")) OrElse (Not tbDocuments.Columns.Exists("SalesDocument_BOID")) Then
				Throw New ArgumentException("Debtor clearing requires table of sales documents passed as a parameter to include ID and BOID columns")
			End If

			' The VB bound is RowCount - 1, so the array has exactly one slot per row.
			Dim documents(tbDocuments.RowCount - 1) As ClearingDocumentInfo

			For row As Integer = 0 To tbDocuments.RowCount - 1
				Dim documentId As Long = tbDocuments.GetValue(row, "SalesDocument_ID")
				Dim documentBoId As Long = tbDocuments.GetValue(row, "SalesDocument_BOID")

				Dim documentInfo As New ClearingDocumentInfo(documentId, documentBoId)
				documents(row) = documentInfo
			Next

			CompletePayment(dbs, companyID, companySiteID, AccountID, currencyID, clearingGuid, paymentDate, documents, checkZeroBalance, ignoreLocks)
		End Sub


		''' <summary>
		''' Queues the core clearing sequence: lock rows, compatibility check, date check, optional
		''' zero-balance check, closing update, mutations and events, then lock removal.
		''' AssertClearingAllowed is the only step that runs immediately rather than at Execute.
		''' </summary>
		Public Sub CompletePayment(dbs As DBScript, companyID As Long, companySiteID As Long, AccountID As Long, currencyID As Long, clearingGuid As String, paymentDate As Date, documents As ClearingDocumentInfo(), checkZeroBalance As Boolean, Optional ignoreLocks As Boolean = False)
			If documents Is Nothing OrElse documents.Length = 0 Then
				Throw New ArgumentNullException("Debtor clearing requires a non-empty table of sales documents as a parameter")
			End If

			' Builds the comma-separated ID list used in every IN clause, e.g. IDs 5, 8, 13 give
			' "5,8,13".
			Dim sb As New System.Text.StringBuilder()

			For Row = 0 To documents.Length - 1
				If Row > 0 Then
					sb.Append(","c)
				End If

				sb.Append(documents(Row).Id)
			Next

			Dim ids = sb.ToString()

			' Called before anything is queued, with ignoreLocks passed straight through.
			AssertClearingAllowed(paymentDate, companyID, companySiteID, ids, ignoreLocks)

			dbs.AddMark("Invoice: LOCK")

			' Adds one lock row per document, tagged with the current session guid; the DELETE at
			' the end of this method removes them in the same script.
			dbs.AddSQL("INSERT INTO tbw2ItemsLocks (ItemLock_InstanceGuid, ItemLock_Item_ID, ItemLock_Item_BOID, ItemLock_Session_Guid) SELECT newid(), SalesDocument_ID, SalesDocument_BOID, '" & Portal.SessionGuid & "' FROM " & _
					"terpSalesDocuments WHERE SalesDocument_ID IN ( " & ids & ")")

			' Selects any listed document that is outside the configured business-object group, or
			' belongs to a different company, site, currency or account, or is not in Released
			' edit status; a single such row makes the Empty check fail.
			sb.Length = 0
			sb.Append("SELECT SalesDocument_ID FROM terpSalesDocuments WHERE SalesDocument_ID IN (")
			sb.Append(ids).Append(") AND (SalesDocument_BOID NOT IN (").Append(Portal.ConfigurationInfo.BusinessObjectGroupInfos("c4ced81c-adc6-4b25-a9c4-c8f43bdfc0d8").MembersID).Append(")")
			sb.Append(" OR SalesDocument_Company_ID <> ").Append(companyID)
			sb.Append(" OR SalesDocument_CompanySite_ID <> ").Append(companySiteID)
			sb.Append(" OR SalesDocument_Currency_ID <> ").Append(currencyID)
			sb.Append(" OR SalesDocument_Account_ID <> ").Append(AccountID)
			sb.Append(" OR SalesDocument_Edit_Status_Dimension_ID <> ").Append(DocumentEditStatus.ID.Released)
			sb.Append(")")

			dbs.AddMark("DebtorClearing.IncompatibleDocuments")
			dbs.AddCheck(CheckType.Empty, sb.ToString())

			' Selects documents dated after the payment date, so the payment date may not precede
			' any cleared document.
			sb.Length = 0
			sb.Append("SELECT 1 FROM terpSalesDocuments WHERE SalesDocument_ID IN (")
			sb.Append(ids).Append(")").Append(" AND SalesDocument_Date > ")
			sb.Append(BusinessObjects.BusinessProperty.GetTimeStamp(paymentDate, DateFormat.GeneralDate))

			dbs.AddMark("DebtorClearing.PaymentDate")
			dbs.AddCheck(CheckType.Empty, sb.ToString())

			' Positive-saldo documents add their total and negative-saldo ones subtract it. For
			' example, an invoice of 100.00 matched by a credit note of 100.00 gives 0 and passes,
			' while a credit note of 80.00 leaves 20.00 and fails.
			If checkZeroBalance Then
				dbs.AddMark("DebtorClearing.NonZeroBalance")
				dbs.AddSelect("saldo",
											ReplaceSQL("SELECT COALESCE(SUM(CASE WHEN [{SQLTemplate.SalesDocuments.WhereDebtorsOpenDebtorsPositiveSaldo}] THEN SalesDocument_AmountTotal WHEN [{SQLTemplate.SalesDocuments.WhereDebtorsOpenDebtorsNegativeSaldo}] THEN -SalesDocument_AmountTotal ELSE 0 END),0) AS value FROM terpSalesDocuments WHERE SalesDocument_ID IN (" _
										   & ids & ")", True))
				dbs.AddCheck(CheckType.Empty, "SELECT 1 WHERE [{ResultSet.saldo.value}] <> 0")
			End If

			dbs.AddMark("Invoice: UPDATE" & AccountID)
			' Closes both status dimensions and stamps the relation guid (bound as @1), the
			' payment date, and a clearing date of today with the time removed. The CONVERT to
			' varchar style 102 and back keeps only the date part.
			dbs.AddSQL("UPDATE terpSalesDocuments SET SalesDocument_Status_Dimension_ID=" & DocumentBase.DocumentStatus.ID.Closed & ", SalesDocument_Edit_Status_Dimension_ID=" & DocumentEditStatus.ID.Closed & ", SalesDocument_DebtorRelationGuid=@1, SalesDocument_DatePayment=" & BusinessObjects.BusinessProperty.GetTimeStamp(paymentDate, DateFormat.GeneralDate) &
					   ", SalesDocument_DateClearing=CONVERT(DATETIME,CONVERT(varchar(10),GETDATE(),102),102)" _
					   & " WHERE SalesDocument_ID IN (" & ids & ")", clearingGuid)

			' Each document gets a write mutation and a delete server event for the current user,
			' both queued into the script.
			For Row = 0 To documents.Length - 1
				Dim documentId = documents(Row).Id
				Dim documentBoId = documents(Row).BoId

				dbs.AddWriteMutation(documentId.ToString, documentBoId)

				Me.Portal.PostServerEvent(dbs, ServerEventEnum.DeleteEvent, documentId, documentBoId, Portal.User.ID)
			Next

			' Static in an instance method keeps the counter across calls on this object, so
			' several CompletePayment calls on one script still get distinct select names
			' (Number1, Number2, …).
			Static lockNumber As Integer = 0
			lockNumber += 1
			dbs.AddSelect("Number" & lockNumber, "SELECT 1")

			' Removes the lock rows by item ID, not by session guid.
			dbs.AddSQL("DELETE FROM tbw2ItemsLocks WHERE ItemLock_Item_ID IN (SELECT SalesDocument_ID FROM terpSalesDocuments WHERE SalesDocument_ID IN (" & ids & "))")

		End Sub


		''' <summary>
		''' Acts only when the clearing currency differs from the base currency or from the company
		''' currency. For each distinct financial account of the cleared documents, it queues a
		''' saldo select and then a profit or a loss document, depending on the sign of that saldo
		''' at Execute time.
		''' </summary>
		Public Sub CreateExchangeRateProfitLossDocuments(dbs As DBScript, companyId As Long, companySiteId As Long, accountID As Long, currencyID As Long, clearingGuid As String, paymentDate As Date, tbDocuments As Tools.Table)
			Dim currencyCalculator As ICurrencyCalculator = CurrencyCalculatorFactory.Instance

			If currencyID <> currencyCalculator.BaseCurrency.Id OrElse
			   currencyID <> currencyCalculator.GetCompanyCurrency(companyId).Id Then

				If tbDocuments Is Nothing OrElse tbDocuments.RowCount = 0 Then
					Throw New ArgumentNullException("Debtor clearing requires a non-empty table of sales documents as a parameter")
				End If
				If (Not tbDocuments.Columns.Exists("SalesDocument_FinancialAccount_ID")) Then
					Throw New ArgumentException("Debtor clearing with exchange rate correction requires table of sales documents passed as a parameter to include financial account column")
				End If

				' Collects the distinct accounts in first-seen order, so three documents on
				' accounts 40, 40 and 41 yield one pass for 40 and one for 41.
				Dim financialAccountIds As New List(Of Long)
				For row As Integer = 0 To tbDocuments.RowCount - 1
					Dim financialAccountId As Long = tbDocuments.GetValue(row, "SalesDocument_FinancialAccount_ID")

					If Not financialAccountIds.Contains(financialAccountId) Then
						financialAccountIds.Add(financialAccountId)
					End If
				Next

				For Each financialAccountId In financialAccountIds

					' Computes BalanceCC and BalanceBC over all non-deleted documents with this
					' relation guid that touch the account on the header or the item. It also
					' computes an account-currency balance that uses the header FAC total when the
					' header account matches and the item FAC amount otherwise.
					Dim sql As New System.Text.StringBuilder()
					sql.Append("SELECT COALESCE(SUM(CASE WHEN [{SQLTemplate.SalesDocuments.WhereDebtorsOpenDebtorsPositiveSaldo}]")
					sql.Append(" THEN SalesDocument_AmountTotalCC WHEN [{SQLTemplate.SalesDocuments.WhereDebtorsOpenDebtorsNegativeSaldo}]")
					sql.Append(" THEN -SalesDocument_AmountTotalCC ELSE 0 END),0) AS BalanceCC")
					sql.Append(", COALESCE(SUM(CASE WHEN [{SQLTemplate.SalesDocuments.WhereDebtorsOpenDebtorsPositiveSaldo}]")
					sql.Append(" THEN SalesDocument_AmountTotalBC WHEN [{SQLTemplate.SalesDocuments.WhereDebtorsOpenDebtorsNegativeSaldo}]")
					sql.Append(" THEN -SalesDocument_AmountTotalBC ELSE 0 END),0) AS BalanceBC")

					sql.Append(", COALESCE(SUM(CASE")
					sql.Append(" WHEN [{SQLTemplate.SalesDocuments.WhereDebtorsOpenDebtorsPositiveSaldo}] AND SalesDocument_FinancialAccount_ID = ").Append(financialAccountId)
					sql.Append(" THEN SalesDocument_AmountTotalFAC")

					sql.Append(" WHEN [{SQLTemplate.SalesDocuments.WhereDebtorsOpenDebtorsNegativeSaldo}] AND SalesDocument_FinancialAccount_ID = ").Append(financialAccountId)
					sql.Append(" THEN -SalesDocument_AmountTotalFAC")

					sql.Append(" WHEN [{SQLTemplate.SalesDocuments.WhereDebtorsOpenDebtorsPositiveSaldo}] AND SalesDocumentItem_FinancialAccount_ID = ").Append(financialAccountId)
					sql.Append(" THEN SalesDocumentItem_AmountFAC")

					sql.Append(" WHEN [{SQLTemplate.SalesDocuments.WhereDebtorsOpenDebtorsNegativeSaldo}] AND SalesDocumentItem_FinancialAccount_ID = ").Append(financialAccountId)
					sql.Append(" THEN -SalesDocumentItem_AmountFAC")

					sql.Append(" ELSE 0 END),0) AS BalanceDebtroFAC")

					sql.Append(" FROM terpSalesDocuments LEFT JOIN terpSalesDocumentsItems ON SalesDocumentItem_ID = SalesDocument_ID")

					sql.Append(" WHERE SalesDocument_DebtorRelationGuid = " & CDBStr(clearingGuid) & " AND (SalesDocument_FinancialAccount_ID = ")
					sql.Append(financialAccountId & " OR SalesDocumentItem_FinancialAccount_ID = " & financialAccountId & ")")
					sql.Append(" AND SalesDocument_Edit_Status_Dimension_ID <> ").Append(DocumentEditStatus.ID.Deleted)

					' The result set name saldo_<account> is what
					' CreateExchangeRateProfitLossDocument references in its placeholders, so both
					' must use the same account ID.
					dbs.AddSelect("saldo_" & financialAccountId, ReplaceSQL(sql.ToString(), True))

					' A positive BalanceCC creates a profit document, a negative one a loss
					' document, and zero creates nothing. Because the creation commands sit inside
					' these branches, they run only in the branch that applies.
					dbs.AddIf(DBCondition.NonEmpty, "SELECT 1 WHERE [{ResultSet.saldo_" & financialAccountId & ".BalanceCC}] > 0")

					CreateExchangeRateProfitLossDocument(dbs, companyId, companySiteId, accountID, currencyID, clearingGuid, paymentDate, financialAccountId, True)


					dbs.AddElseIf(DBCondition.NonEmpty, "SELECT 1 WHERE [{ResultSet.saldo_" & financialAccountId & ".BalanceCC}] < 0")

					CreateExchangeRateProfitLossDocument(dbs, companyId, companySiteId, accountID, currencyID, clearingGuid, paymentDate, financialAccountId, False)

					dbs.AddEndIf()

				Next

			End If

		End Sub

		''' <summary>
		''' Creates a closed document in company currency with zero amounts and queues its save. Two
		''' UPDATEs then fill the real amounts from the saldo_&lt;account&gt; result set, because
		''' those values exist only at Execute time. Returns the new document's GUID.
		''' </summary>
		Private Function CreateExchangeRateProfitLossDocument(dbs As DBScript, companyId As Long, companySiteId As Long, accountID As Long, currencyID As Long, clearingGuid As String, paymentDate As Date, debtorAccountId As Long, isProfit As Boolean) As String
			Dim currencyCalculator As ICurrencyCalculator = CurrencyCalculatorFactory.Instance

			' The header books to the company's exchange-rate difference account, while the item
			' (set below) books to the debtor account being corrected.
			Dim diffFinancialAccountId = Portal.Cache.GetItemID(companyId, "[{Company_ExchangeRateDiff_FinancialAccount_ID}]")

			Dim documentBOID As String

			' isProfit selects between two fixed business object types.
			If isProfit Then
				documentBOID = "7192d85d-db4d-43a1-a014-333d8a20bed3"
			Else
				documentBOID = "4e593b18-ed43-4dda-8f87-6b49ea30ce78"
			End If

			Dim document = Portal.CreateItem(documentBOID, False)

			document.Properties("SalesDocument_Company_ID").Value = companyId
			document.Properties("SalesDocument_CompanySite_ID").Value = companySiteId
			document.Properties("SalesDocument_Account_ID").Value = accountID
			' The document is created in company currency, not the clearing currency, which the
			' FAC branch below relies on when it compares currencies.
			document.Properties("SalesDocument_Currency_ID").Value = currencyCalculator.GetCompanyCurrency(companyId).Id
			document.Properties("SalesDocument_FinancialAccount_ID").Value = diffFinancialAccountId
			document.Properties("SalesDocument_Personnel_ID").Value = Portal.User.ID
			document.Properties("SalesDocument_Date").Value = paymentDate
			document.Properties("SalesDocument_DatePayment").Value = paymentDate
			document.Properties("SalesDocument_DateClearing").Value = System.DateTime.Today


			document.Properties("SalesDocument_DebtorRelationGuid").Value = clearingGuid
			' Zero placeholders only; the UPDATEs after the save overwrite these amounts.
			document.Properties("SalesDocument_AmountTotal").ManagedValue = 0
			document.Properties("SalesDocument_AmountTax").ManagedValue = 0

			document.Properties("SalesDocumentItem_Amount").ManagedValue = 0
			document.Properties("SalesDocumentItem_AmountTax").ManagedValue = 0

			document.Properties("SalesDocumentItem_FinancialAccount_ID").Value = debtorAccountId
			document.Properties("SalesDocumentItem_Taxcode_ID").Value = Nothing
			document.Properties("SalesDocument_Status_Dimension_ID").Value = DocumentBase.DocumentStatus.ID.Closed
			document.Properties("SalesDocument_Edit_Status_Dimension_ID").Value = DocumentEditStatus.ID.Closed

			' Exchange rate difference
			Dim exchangeRatepart As String = Nothing
			Dim fieldExchangeRateAmount As String = Nothing

			' With company currency equal to base currency all rates are 1. Otherwise the rate is
			' BalanceBC / BalanceCC, e.g. 11.00 / 10.00 = 1.1. BalanceCC is never zero here
			' because of the caller's > 0 / < 0 branches.
			If currencyCalculator.GetCompanyCurrency(companyId).Id = currencyCalculator.BaseCurrency.Id Then
				exchangeRatepart = ", SalesDocument_CC_CurrencyRate = 1, SalesDocument_FAC_CurrencyRate = 1, SalesDocument_CurrencyRate = 1"
			Else
				exchangeRatepart = ", SalesDocument_CC_CurrencyRate = [{ResultSet.saldo_" & debtorAccountId & ".BalanceBC}] / [{ResultSet.saldo_" & debtorAccountId & ".BalanceCC}]"
				exchangeRatepart &= ", SalesDocument_FAC_CurrencyRate =[{ResultSet.saldo_" & debtorAccountId & ".BalanceBC}] / [{ResultSet.saldo_" & debtorAccountId & ".BalanceCC}]"
				exchangeRatepart &= ", SalesDocument_CurrencyRate = [{ResultSet.saldo_" & debtorAccountId & ".BalanceBC}] / [{ResultSet.saldo_" & debtorAccountId & ".BalanceCC}]"
			End If

			Dim fieldExchangeRateAmountFAC As String = Nothing
			' The FAC currency is read from the freshly created document, whose properties the
			' code above did not set.
			Dim debtorFACCurrencyId = CType(document.Properties("SalesDocumentItem_FAC_Currency_ID").Value, Long)
			' If debtor currency equals to clearing currency, fill 0 amount in col FAC
			' Clearing currency - it is the currency of invoice lines that are being authorized
			If debtorFACCurrencyId = currencyID Then
				' Otherwise the FAC amount takes the balance already held in the matching
				' currency: BalanceCC when the FAC currency is the company currency, BalanceBC
				' when it is the base currency, and the account-currency sum from the saldo query
				' when it is any other currency.
				fieldExchangeRateAmountFAC = ", SalesDocumentItem_AmountFAC = 0"
			ElseIf debtorFACCurrencyId = CType(document.Properties("SalesDocument_Currency_ID").Value, Long) Then
				fieldExchangeRateAmountFAC = ", SalesDocumentItem_AmountFAC = [{ResultSet.saldo_" & debtorAccountId & ".BalanceCC}]"
			ElseIf debtorFACCurrencyId = currencyCalculator.BaseCurrency.Id Then
				fieldExchangeRateAmountFAC = ", SalesDocumentItem_AmountFAC = [{ResultSet.saldo_" & debtorAccountId & ".BalanceBC}]"
			Else
				'In case this is the case, there will be a need to selct the total line amount in FAC, and select the total invoice amount except for the current lines in CC and BC
				Portal.Trace.Log(String.Format("Exchange rate profit-loss document is created for debtor account currency [{0}], which differs from the clearing, company and portal currencies", debtorFACCurrencyId), Me)

				fieldExchangeRateAmountFAC = ", SalesDocumentItem_AmountFAC = [{ResultSet.saldo_" & debtorAccountId & ".BalanceDebtroFAC}]"
			End If

			' The save must be queued before the UPDATEs, since they resolve the new row's ID from
			' the document GUID inside the script.
			document.SaveAndCloseToDBScript(dbs)
			'the item is marked as member of the client/server digest. for proper further processing, the digest will be called within next commands

			If isProfit Then
				' Profit case: the amounts are copied from the saldo with their sign unchanged,
				' and the FAC total is set to the CC balance.
				dbs.AddSQL("UPDATE terpSalesDocuments SET" &
						 " SalesDocument_AmountTotal = [{ResultSet.saldo_" & debtorAccountId & ".BalanceCC}]" &
						 ", SalesDocument_AmountTotalFAC = [{ResultSet.saldo_" & debtorAccountId & ".BalanceCC}]" &
						 ", SalesDocument_AmountTotalCC = [{ResultSet.saldo_" & debtorAccountId & ".BalanceCC}]" &
						 ", SalesDocument_AmountTotalBC = [{ResultSet.saldo_" & debtorAccountId & ".BalanceBC}]" &
						 ", SalesDocument_Input_CurrencyRate = 1" &
						 exchangeRatepart &
						 " WHERE SalesDocument_ID = " & BusinessObjects.ResolveID.FromGuid(dbs, document.GUID))
				dbs.AddSQL("UPDATE terpSalesDocumentsItems SET" &
						 " SalesDocumentItem_Amount = [{ResultSet.saldo_" & debtorAccountId & ".BalanceCC}]" &
						 fieldExchangeRateAmountFAC &
						 ", SalesDocumentItem_AmountCC = [{ResultSet.saldo_" & debtorAccountId & ".BalanceCC}]" &
						 ", SalesDocumentItem_AmountBC = [{ResultSet.saldo_" & debtorAccountId & ".BalanceBC}]" &
						 fieldExchangeRateAmount &
						 " WHERE SalesDocumentItem_ID = " & BusinessObjects.ResolveID.FromGuid(dbs, document.GUID))
			Else
				' Loss case: BalanceCC is negative here, so multiplying by -1 stores positive
				' amounts, e.g. -4.00 becomes 4.00.
				dbs.AddSQL("UPDATE terpSalesDocuments SET" &
						 " SalesDocument_AmountTotal = -1 * [{ResultSet.saldo_" & debtorAccountId & ".BalanceCC}]" &
						 ", SalesDocument_AmountTotalFAC = -1 * [{ResultSet.saldo_" & debtorAccountId & ".BalanceCC}]" &
						 ", SalesDocument_AmountTotalCC = -1 * [{ResultSet.saldo_" & debtorAccountId & ".BalanceCC}]" &
						 ", SalesDocument_AmountTotalBC = -1 * [{ResultSet.saldo_" & debtorAccountId & ".BalanceBC}]" &
						 ", SalesDocument_Input_CurrencyRate = 1" &
						 exchangeRatepart &
						 " WHERE SalesDocument_ID = " & BusinessObjects.ResolveID.FromGuid(dbs, document.GUID))

				' Appending " * (-1)" multiplies the chosen FAC expression, e.g. "= [BalanceBC] *
				' (-1)"; in the zero case it yields 0 * (-1) = 0.
				dbs.AddSQL("UPDATE terpSalesDocumentsItems SET" &
						 " SalesDocumentItem_Amount = -1 * [{ResultSet.saldo_" & debtorAccountId & ".BalanceCC}]" &
						 fieldExchangeRateAmountFAC & " * (-1)" &
						 ", SalesDocumentItem_AmountCC = -1 * [{ResultSet.saldo_" & debtorAccountId & ".BalanceCC}]" &
						 ", SalesDocumentItem_AmountBC = -1 * [{ResultSet.saldo_" & debtorAccountId & ".BalanceBC}]" &
						 fieldExchangeRateAmount &
						 " WHERE SalesDocumentItem_ID = " & BusinessObjects.ResolveID.FromGuid(dbs, document.GUID))
			End If

			Return document.GUID

		End Function

		''' <summary>
		''' Splits the absolute balance across the grouped positive invoice lines in proportion to
		''' their amounts. It creates one closed document per group, carrying the relation guid, the
		''' given profit-and-loss account and the booking text. Zero balance, a zero account or an
		''' empty invoice set throws.
		''' </summary>
		Private Sub CreateAdditionalRevenueOrPaymentReduction(dbs As DBScript, documentIds As IEnumerable(Of Nortavex.ObjectModel.ItemUniqueId), relGuid As String, paymentDate As Date, balance As Decimal, profitAndLossAccountId As Long, financialAccountText As String, commonTaxCodeId As Long?)
			If balance = 0 Then
				Throw New ArgumentException("Additional revenue / payment reduction requires non-zero saldo!")
			End If

			If profitAndLossAccountId = 0 Then
				Throw New ArgumentException("Cost reduction / additional costs requires profit loss financial account!")
			End If

			AssertCommonTaxcodeId(commonTaxCodeId)

			' Both queries are fetched in one GetTables call: index 0 holds the header data copied
			' onto every new document, and index 1 holds the line groups from
			' GetInvoiceLinesGroupedSql.
			Dim invoiceSqls(1) As String
			Dim sql As New System.Text.StringBuilder
			sql.Append("SELECT SalesDocument_ID, SalesDocument_BOID, SalesDocument_AmountTotal, SalesDocument_AmountTax, SalesDocument_Taxcode_ID")
			sql.Append(", SalesDocument_Company_ID, SalesDocument_CompanySite_ID, SalesDocument_Account_ID, SalesDocument_AccountContact_ID")
			sql.Append(", SalesDocument_Currency_ID, SalesDocument_CurrencyRate, SalesDocument_Project_ID, SalesDocument_BankAccount_ID")
			sql.Append(", SalesDocument_FinancialAccount_ID")
			sql.Append(" FROM terpSalesDocuments INNER JOIN terpCompanies ON Company_ID=SalesDocument_Company_ID")
			sql.Append(" WHERE SalesDocument_ID IN (").Append(String.Join(",", documentIds.Select(Function(x) x.Id))).Append(")")
			invoiceSqls(0) = ReplaceSQL(sql.ToString, False)
			invoiceSqls(1) = GetInvoiceLinesGroupedSql(documentIds.Select(Function(x) x.Id), commonTaxCodeId)

			Dim tables = Portal.GetTables(invoiceSqls)
			Dim tbInvoice = tables(0)
			Dim tbPostions = tables(1)
			If tbInvoice.RowCount > 0 Then

				' The HAVING clause keeps only groups with positive sums, so the Abs here does not
				' change the total.
				Dim totalAmount As Decimal = 0
				For row As Integer = 0 To tbPostions.RowCount - 1
					Dim amount = Math.Abs(CType(tbPostions.GetValue(row, "Amount"), Decimal))
					totalAmount += amount
				Next

				If totalAmount = 0 Then
					Throw New Exception(Portal.Translation.GetFieldCurrentCaption("ClearingPayment.Debtors.ZeroOutstandingItemsBalance"))
				End If

				Dim documentBoId As String
				' The sign of the balance chooses the document type, and all amounts written
				' afterwards are absolute.
				If balance > 0 Then
					documentBoId = Constants.Sales.Objects.AdditionalRevenue.Guid
				Else
					documentBoId = Constants.Sales.Objects.ReductionOfRevenues.Guid
				End If

				' Walks the groups backwards, so index 0 comes last and takes whatever is left,
				' which absorbs rounding differences.
				Dim paybackAmount = Math.Abs(balance)
				For i As Integer = tbPostions.RowCount - 1 To 0 Step -1
					Dim document As BusinessObjects.BusinessItem = Portal.CreateItem(documentBoId, False)
					document.Properties("SalesDocument_Company_ID").Value = tbInvoice.GetValue("SalesDocument_Company_ID")
					document.Properties("SalesDocument_CompanySite_ID").Value = tbInvoice.GetValue("SalesDocument_CompanySite_ID")
					document.Properties("SalesDocument_Date").Value = paymentDate

					document.Properties("SalesDocument_Account_ID").Value = tbInvoice.GetValue("SalesDocument_Account_ID")
					document.Properties("SalesDocument_AccountContact_ID").Value = tbInvoice.GetValue("SalesDocument_AccountContact_ID")

					document.Properties("SalesDocument_Project_ID").Value = tbInvoice.GetValue("SalesDocument_Project_ID")
					document.Properties("SalesDocument_Currency_ID").Value = tbInvoice.GetValue("SalesDocument_Currency_ID")
					document.Properties("SalesDocument_BankAccount_ID").Value = tbInvoice.GetValue("SalesDocument_BankAccount_ID")

					document.Properties("SalesDocument_FinancialAccount_ID").Value = profitAndLossAccountId
					document.Properties("SalesDocument_Subject").Value = financialAccountText

					Dim paybackPartialAmount As Decimal = 0
					Dim partialAmount = Math.Abs(CType(tbPostions.GetValue(i, "Amount"), Decimal))
					' Each share is rounded to 2 decimals. For example, a balance of 10.00 over
					' three groups of 1 gives 3.33, then 3.33, and then the remaining 3.34 at
					' index 0, for a total of exactly 10.00.
					paybackPartialAmount = Math.Round(Math.Abs(balance) * partialAmount / totalAmount, 2)

					' Caps the share at the unallocated remainder, so the total never exceeds the
					' balance.
					If paybackAmount < paybackPartialAmount Then
						paybackPartialAmount = paybackAmount
					Else
						If i = 0 Then
							paybackPartialAmount = paybackAmount
						End If
					End If

					'reduce the minimum 0
					paybackAmount -= paybackPartialAmount


					' Tax is taken out of the gross share through ITaxCalculator.GetTaxGross, and
					' the item holds the net part. A tax code of 0 means no tax, so net equals
					' gross.
					Dim taxAmount As Decimal = 0
					Dim taxCodeId As Long = tbPostions.GetValue(i, "Runtime_Taxcode_ID")
					If taxCodeId <> 0 Then
						taxAmount = Nortavex.ContainerFactory.GetItem(Of Nortavex.Business.Taxes.ITaxCalculator)().GetTaxGross(taxCodeId, paybackPartialAmount)
					End If

					document.Properties("SalesDocumentItem_Amount").ManagedValue = paybackPartialAmount - taxAmount

					document.Properties("SalesDocument_AmountTotal").ManagedValue = paybackPartialAmount
					document.Properties("SalesDocument_AmountTax").ManagedValue = taxAmount

					document.Properties("SalesDocumentItem_AmountTax").ManagedValue = taxAmount


					document.Properties("SalesDocument_Personnel_ID").Value = Portal.User.ID

					document.Properties("SalesDocument_DatePayment").Value = paymentDate
					document.Properties("SalesDocument_DateClearing").Value = System.DateTime.Today

					document.Properties("SalesDocument_DebtorRelationGuid").Value = relGuid

					' The group's account comes from the source document headers
					' (Runtime_FinancialAccount_ID in the grouped query).
					document.Properties("SalesDocumentItem_FinancialAccount_ID").Value = tbPostions.GetValue(i, "Runtime_FinancialAccount_ID")
					document.Properties("SalesDocumentItem_Taxcode_ID").Value = taxCodeId

					document.Properties("SalesDocument_Status_Dimension_ID").Value = DocumentBase.DocumentStatus.ID.Closed
					document.Properties("SalesDocument_Edit_Status_Dimension_ID").Value = DocumentEditStatus.ID.Closed
					document.SaveAndCloseToDBScript(dbs)
					'the item is marked as member of the client/server digest. for proper further processing, the digest will be called within next commands

					'reduce the minimum 0
					If paybackAmount <= 0 AndAlso i > 0 Then
						Portal.Trace.Log("Remainding saldo for a clearing payment has reached zero before the amount has been divided between all tax codes.")
						Exit For
					End If
				Next
			Else
				Throw New ArgumentException("Additional revenue / payment reduction requires at least one sales document!")
			End If
		End Sub

		''' <summary>
		''' Builds a CTE that unions the gross line amounts (amount plus tax) of item-based
		''' documents with the header totals of a second document group. It then sums them per
		''' account and tax code and keeps only positive sums. A given taxCodeId replaces every
		''' row's tax code, so the grouping then falls on the account alone.
		''' </summary>
		Private Function GetInvoiceLinesGroupedSql(documentIds As IEnumerable(Of Long), taxCodeId As Long?) As String
			Dim sql As New System.Text.StringBuilder

			sql.Append("WITH tDistribution AS (")
			sql.Append(" SELECT SalesDocument_FinancialAccount_ID AS Runtime_FinancialAccount_ID")
			If taxCodeId.HasValue Then
				sql.Append(",").Append(taxCodeId.Value).Append(" AS Runtime_Taxcode_ID")
			Else
				sql.Append(" ,SalesDocumentItem_Taxcode_ID AS Runtime_Taxcode_ID")
			End If
			sql.Append(" ,(SalesDocumentItem_Amount + SalesDocumentItem_AmountTax) AS Runtime_AmountTotal")
			sql.Append(" FROM terpSalesDocuments JOIN terpSalesDocumentsItems ON SalesDocumentItem_SalesDocument_ID=SalesDocument_ID")
			sql.Append(" WHERE SalesDocumentItem_BOID IN ([{GetBusinessObjectMemberIDs(3fe286ee-c75f-48dc-9c73-1775b0205911)}])")
			sql.Append(" AND SalesDocument_BOID IN ([{GetBusinessObjectMemberIDs(66290d02-35d2-44c4-b41b-4be250008eb1)}])")
			sql.Append(" AND SalesDocument_ID IN (").Append(String.Join(",", documentIds)).Append(")")
			sql.Append(" AND SalesDocumentItem_FinancialAccount_ID IS NOT NULL")
			sql.Append(" AND SalesDocumentItem_Taxcode_ID IS NOT NULL")

			sql.Append(" UNION ALL")
			sql.Append(" SELECT SalesDocument_FinancialAccount_ID AS Runtime_FinancialAccount_ID")
			If taxCodeId.HasValue Then
				sql.Append(",").Append(taxCodeId.Value).Append(" AS Runtime_Taxcode_ID")
			Else
				sql.Append(" ,SalesDocument_Taxcode_ID AS Runtime_Taxcode_ID")
			End If
			sql.Append(" ,SalesDocument_AmountTotal AS Runtime_AmountTotal")
			sql.Append(" FROM terpSalesDocuments")
			sql.Append(" WHERE SalesDocument_BOID IN ([{GetBusinessObjectMemberIDs(695f9fd1-7023-44ae-b061-05735e958d6e)}])")
			sql.Append(" AND SalesDocument_ID IN (").Append(String.Join(",", documentIds)).Append(")")
			sql.Append(")")

			sql.Append(" SELECT Runtime_FinancialAccount_ID, Runtime_Taxcode_ID")
			sql.Append(" ,SUM(Runtime_AmountTotal) AS Amount")
			sql.Append(" FROM tDistribution")
			sql.Append(" GROUP BY Runtime_FinancialAccount_ID, Runtime_Taxcode_ID")
			sql.Append(" HAVING SUM(Runtime_AmountTotal) > 0")

			Return ReplaceSQL(sql.ToString(), False)
		End Function


		''' <summary>
		''' Delegates to the base undo with the sales table prefix, the clearable-debtor group, the
		''' debtor status dimension and the generated document types.
		''' </summary>
		Public Sub UndoClearingPayment(documentIds As IEnumerable(Of Long)) Implements IDebtorClearingService.UndoClearingPayment
			UndoClearingPaymentInternal(documentIds, "Sales", Constants.Sales.Groups.ClearableDebtorDocuments.Guid, GetClearingGeneratedDocumentBoids(), Constants.Sales.Dimensions.DocumentStatusDebtor.Id, Nothing, 0)
		End Sub

		''' <summary>
		''' Uses the same generated-type set as UndoClearingPayment, so both agree on which
		''' documents count as clearing-generated.
		''' </summary>
		Public Function GetUndoClearingPaymentHasDocumentsToDelete(documentIds As IEnumerable(Of Long)) As Boolean Implements IDebtorClearingService.GetUndoClearingPaymentHasDocumentsToDelete
			Return GetUndoClearingPaymentHasDocumentsToDeleteInner("Sales", documentIds, GetClearingGeneratedDocumentBoids())
		End Function

		''' <summary>
		''' Builds a new set on each call, so a caller may change it without affecting other calls.
		''' </summary>
		Private Function GetClearingGeneratedDocumentBoids() As HashSet(Of Long)
			Dim clearingGeneratedDocumentBoids As New HashSet(Of Long) From {
				Constants.Sales.Objects.AdditionalRevenue.Id,
				Constants.Sales.Objects.ReductionOfRevenues.Id,
				Constants.Sales.Objects.DebtorGainOnExchange.Id,
				Constants.Sales.Objects.DebtorLossOnExchange.Id
			}
			Return clearingGeneratedDocumentBoids
		End Function

	End Class
End Namespace
