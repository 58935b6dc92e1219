' Settles creditor purchase documents against each other inside one queued database script that
' runs as a single transaction. ClearDocuments loads the selected documents and derives a clearing
' date. CompletePayment then queues locks, compatibility and date checks, an optional zero-net
' check, the closing updates and the lock release. When an open balance is supplied,
' CreateCostReductionOrAdditionalCost queues balancing documents spread over the invoices' cost
' lines. CreateExchangeRateProfitLossDocuments finally queues, per financial account, a gain or
' loss document whose amounts come from result sets computed while the script runs. The clearing
' GUID written to every cleared and generated document is what the later balance queries select
' on, so the order in which steps are queued matters.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.BusinessObjects
Imports BW2Client
Imports BW2Client.Enums
Imports OblaTec.BW2Global
Imports Nortavex.Business
Imports Nortavex.Business.Finance.Clearing
Imports Nortavex.Business.Taxes
Imports Nortavex.BW2Client.Extensions
Imports Nortavex.ObjectModel
Imports OblaTec.BusinessSuite.Purchase.Documents
Imports OblaTec.BusinessSuite.SalesPurchaseBase

Namespace Financials.Creditors

    ''' <summary>
    ''' Contains core logic for system wide creditor clearing payment functionality
    ''' </summary>
    Public Class CreditorClearingPaymentMethods
        Inherits ClearingPaymentMethods
        Implements ICreditorClearingService

        ''' <summary>
        ''' Only forwards the portal to the base class; every later query, item creation and script
        ''' in this class goes through that Portal.
        ''' </summary>
        Public Sub New(portal As BW2Browser.Portal)
            MyBase.New(portal)
        End Sub

        ''' <summary>
        ''' Clears documents as specified by a set of parameters, execution is wrapped in a transaction
        ''' </summary>
        ''' <param name="parameters">Clearing parameters to be used</param>
        Public Sub ClearDocuments(parameters As ClearingParameters) Implements ICreditorClearingService.ClearDocuments
            ' Passing Nothing as the balance selects the full-clearing path, where CompletePayment
            ' itself checks that the selected documents net to zero.
            ClearDocuments(parameters, Nothing)
        End Sub

        ''' <summary>
        ''' Clears documents as specified by a set of parameters and balance. Cost reduction / additional cost 
        ''' document will be created for the supplied balance. If the balance is not supplied, the documents will
        ''' be completely cleared. Execution is wrapped in a transaction. 
        ''' </summary>
        ''' <param name="parameters">Clearing parameters to be used</param>
        ''' <param name="balance">Balance of non-cleared documents (leftover balance after part payment). Can be supplied via GetBalance method</param>
        Public Sub ClearDocuments(parameters As ClearingParameters, balance As OpenBalance) Implements ICreditorClearingService.ClearDocuments
            ' Runs before parameters.DocumentIds is joined into the SQL below, so the ID list is
            ' only used after this assertion returns.
            AssertParametersAreValid(parameters)

            ' Fetches only the columns later steps read: ID and BOID for CompletePayment, the
            ' financial account for the exchange-rate step, and the date for GetClearingDate.
            Dim tbDocuments = Portal.GetTable(
                $"SELECT PurchaseDocument_ID, PurchaseDocument_BOID
, PurchaseDocument_FinancialAccount_ID, PurchaseDocument_Date
FROM terpPurchaseDocuments
WHERE PurchaseDocument_ID IN ({String.Join(",", parameters.DocumentIds)})")

            ' The clearing date is derived from the requested date and the loaded document dates;
            ' CompletePayment later rejects any document dated after it through its PaymentDate
            ' check.
            Dim clearingDate = GetClearingDate(parameters.ClearingDate, tbDocuments)
            ' Every call inside this block only queues statements, checks and items on the script;
            ' nothing reaches the database until Execute at the end.
            Using dbs = Portal.CreateDBScript()
                ' With the transaction opened first and committed on execute, the locks, checks,
                ' closing updates and generated documents are applied as one unit.
                dbs.AddBeginTransaction()
                dbs.AddCommitAllTransactionsOnExecute()
                ' Without a balance, the zero-net check runs over the selected documents inside
                ' CompletePayment. With a balance, that check is switched off there, and a check
                ' over the whole clearing relation is added after the balancing documents are
                ' queued.
                If balance Is Nothing Then
                    CompletePayment(dbs, parameters.CompanyId, parameters.CompanySiteId, parameters.AccountId, parameters.CurrencyId, parameters.ClearingRelationGuid,
                        clearingDate, tbDocuments, True) 'Balance is zero and a check is done for leftover balance after update of documents
                Else
                    ' False disables CompletePayment's own zero-net check, because a part payment
                    ' is expected to leave a remainder until the balancing documents are added.
                    CompletePayment(dbs, parameters.CompanyId, parameters.CompanySiteId, parameters.AccountId, parameters.CurrencyId, parameters.ClearingRelationGuid,
                        clearingDate, tbDocuments, False) 'Clearing documents are closed and gain / loss on exchange rate documents are generated. 
                    'Balance can be non-zero and is corrected via cost reduction / additional cost document
                    CreateCostReductionOrAdditionalCost(dbs, parameters.DocumentIds, parameters.ClearingRelationGuid, clearingDate, balance.Amount, balance.BookOnFinancialAccountId, balance.BookingText, balance.CommonTaxcodeId)
                    ' This check has to be queued after the balancing documents. It sums every
                    ' document carrying the clearing GUID, including the new ones, so the
                    ' generated documents must offset the remainder exactly. Otherwise the select
                    ' returns a nonzero value and the empty-check fails.
                    dbs.AddMark("CreditorClearing.NonZeroBalance") 'Ensure final balance after part payment is zero
                    ' It filters on PurchaseDocument_DebtorRelationGuid, which CompletePayment's
                    ' queued UPDATE sets to the clearing GUID. The select sees the cleared
                    ' documents only because it executes after that update in the same script.
                    dbs.AddSelect("costReductionOrAdditionalCostSaldo", ReplaceSQL("SELECT COALESCE(SUM(CASE WHEN PurchaseDocument_BOID IN ([{GetBusinessObjectMemberIDs(4cc37df5-22b3-4e5f-b6d2-7e5a0ea0daab)}]) THEN PurchaseDocument_AmountTotal WHEN PurchaseDocument_BOID IN ([{GetBusinessObjectMemberIDs(6695f1e8-8e7c-4bf0-9cde-94aa4f77da55)}]) THEN -PurchaseDocument_AmountTotal ELSE 0 END),0) AS value FROM terpPurchaseDocuments WHERE PurchaseDocument_DebtorRelationGuid = " & CDBStr(parameters.ClearingRelationGuid), True, Nothing, False))
                    ' CheckType.Empty passes only when the query returns no rows. The placeholder
                    ' is replaced at execution time with the value column of the result set
                    ' selected just above.
                    dbs.AddCheck(CheckType.Empty, "SELECT 1 WHERE [{ResultSet.costReductionOrAdditionalCostSaldo.value}] <> 0")
                End If

                ' Queued on both paths and after all updates, because its balance queries select
                ' documents by the clearing GUID that those updates and the generated documents
                ' carry.
                CreateExchangeRateProfitLossDocuments(dbs, parameters.CompanyId, parameters.CompanySiteId, parameters.AccountId, parameters.CurrencyId, parameters.ClearingRelationGuid,
                    clearingDate, tbDocuments)
                ' Runs all queued statements in the order they were added, within the transaction
                ' opened above.
                dbs.Execute()
            End Using
        End Sub

        ''' <summary>
        ''' Gets the latest date from the passed table of documents. If there is at least one document being
        ''' before the latest date then ClearingPayment.Creditors.EarliestPossibleClearingDateBeforeTransactionDate
        ''' is returned
        ''' </summary>
        Public Overrides Function GetEarliestPossibleClearingDate(tbDocuments As Tools.Table) As Date
            ' Passes the purchase date column name to the base implementation, so the supplied
            ' table must contain PurchaseDocument_Date.
            Return GetEarliestPossibleClearingDate(tbDocuments, "PurchaseDocument_Date")
        End Function


        ''' <summary>
        ''' Creates clearing document and links cleared payments and payments invoices to it as a part of payment process.
        ''' </summary>
        Public Sub CompletePayment(dbs As DBScript, companyID As Int64, companySiteID As Int64, AccountID As Int64, currencyID As Int64, clearingGuid As String, paymentDate As Date, tbDocuments As BW2Browser.Tools.Table, checkZeroBalance As Boolean)
            ' Only ID and BOID are required here; the financial account column is checked
            ' separately by the exchange-rate step, and only when that step needs it.
            If tbDocuments.Columns.Exists("PurchaseDocument_ID") = False OrElse tbDocuments.Columns.Exists("PurchaseDocument_BOID") = False Then
                Throw New ArgumentException("Creditor clearing requires table of purchase documents passed as a parameter to include ID and BOID columns")
            End If

            ' ID and BOID are kept as pairs because the write mutations and server events below
            ' need both, while the SQL statements need only the IDs.
            Dim listDocumentsIds = New List(Of ItemUniqueId)
            For i = 0 To tbDocuments.RowCount - 1
                listDocumentsIds.Add(New ItemUniqueId(tbDocuments.GetValueAsInt64(i, "PurchaseDocument_ID"), tbDocuments.GetValueAsInt64(i, "PurchaseDocument_BOID")))
            Next

            ' Built once and reused by every statement below, so the locks, checks, updates and
            ' lock release all target exactly the rows in the supplied table.
            Dim commaSeparatedDocumentIds = String.Join(",", listDocumentsIds.Select(Function(x) x.Id))

            ' Called directly rather than queued, so this validation against the payment date,
            ' company and site happens now, before the script runs.
            AssertClearingAllowed(paymentDate, companyID, companySiteID, commaSeparatedDocumentIds, False)

            ' Inserts one lock row per document, tagged with the current session GUID. The DELETE
            ' at the end of this method removes these rows after the checks and updates have been
            ' queued.
            dbs.AddMark("Invoice: LOCK")
            dbs.AddSQL("INSERT INTO tbw2ItemsLocks (ItemLock_InstanceGuid, ItemLock_Item_ID, ItemLock_Item_BOID, ItemLock_Session_Guid) SELECT newid(), PurchaseDocument_ID, PurchaseDocument_BOID, '" & Portal.SessionGuid & "' FROM terpPurchaseDocuments WHERE PurchaseDocument_ID IN ( " & commaSeparatedDocumentIds & ")")

            Dim sbWhereClause As New Text.StringBuilder
            sbWhereClause.Append("SELECT PurchaseDocument_ID FROM terpPurchaseDocuments WHERE PurchaseDocument_ID IN (")
            sbWhereClause.Append(commaSeparatedDocumentIds)
            ' A row is returned, and the check fails, if any selected document is outside the
            ' clearable creditor group or differs from the requested company, site, currency or
            ' account. The same happens if its edit status is anything other than Released.
            sbWhereClause.Append(") AND (PurchaseDocument_BOID NOT IN (")
            sbWhereClause.Append(String.Join(",", Constants.Purchase.Groups.ClearableCreditorDocuments.MemberIds))
            sbWhereClause.Append(")")
            sbWhereClause.Append(" OR PurchaseDocument_Company_ID <> ").Append(companyID)
            sbWhereClause.Append(" OR PurchaseDocument_CompanySite_ID <> ").Append(companySiteID)
            sbWhereClause.Append(" OR PurchaseDocument_Currency_ID <> ").Append(currencyID)
            sbWhereClause.Append(" OR PurchaseDocument_Account_ID <> ").Append(AccountID)
            sbWhereClause.Append(" OR PurchaseDocument_Edit_Status_Dimension_ID <> ").Append(DocumentEditStatus.ID.Released)
            sbWhereClause.Append(")")
            dbs.AddMark("CreditorClearing.IncompatibleDocuments")
            dbs.AddCheck(CheckType.Empty, sbWhereClause.ToString)

            ' Setting Length to 0 empties the builder so it can be reused for the date check.
            sbWhereClause.Length = 0
            sbWhereClause.Append("SELECT 1 FROM terpPurchaseDocuments WHERE PurchaseDocument_ID IN (")
            sbWhereClause.Append(commaSeparatedDocumentIds).Append(")")
            ' Rejects any document dated after the payment date, which is written into the SQL as
            ' a timestamp literal produced by GetTimeStamp.
            sbWhereClause.Append(" AND PurchaseDocument_Date > ")
            sbWhereClause.Append(BusinessProperty.GetTimeStamp(paymentDate, DateFormat.GeneralDate))
            dbs.AddMark("CreditorClearing.PaymentDate")
            dbs.AddCheck(CheckType.Empty, sbWhereClause.ToString)

            ' Skipped when a balance is being settled, because the caller instead checks the whole
            ' clearing relation after adding the balancing documents.
            If checkZeroBalance Then
                dbs.AddMark("CreditorClearing.NonZeroBalance") 'Ensure final balance after part payment is zero
                ' Sums only the selected documents: members of the first group add their total,
                ' members of the second group subtract it, and all others count as 0. COALESCE
                ' turns an empty sum into 0. Example: first-group totals of 120 and 80 against a
                ' second-group total of 200 give 120 + 80 - 200 = 0, so the check passes.
                dbs.AddSelect("saldo", ReplaceSQL("SELECT COALESCE(SUM(CASE WHEN PurchaseDocument_BOID IN ([{GetBusinessObjectMemberIDs(4cc37df5-22b3-4e5f-b6d2-7e5a0ea0daab)}]) THEN PurchaseDocument_AmountTotal WHEN PurchaseDocument_BOID IN ([{GetBusinessObjectMemberIDs(6695f1e8-8e7c-4bf0-9cde-94aa4f77da55)}]) THEN -PurchaseDocument_AmountTotal ELSE 0 END),0) AS value FROM terpPurchaseDocuments WHERE PurchaseDocument_ID IN (" & commaSeparatedDocumentIds & ")", True, Nothing, False))
                dbs.AddCheck(CheckType.Empty, "SELECT 1 WHERE [{ResultSet.saldo.value}] <> 0")
            End If

            ' The closing updates are queued after all checks, so they follow them in the executed
            ' script.
            dbs.AddMark("Invoice: UPDATE" & AccountID)
            ' Closes the documents in both status dimensions and records the payment date. It
            ' stores the clearing GUID, passed as @1, that the later balance queries select by.
            ' The clearing date is set to the server's current date, with the time part removed by
            ' the style-102 CONVERT round trip.
            dbs.AddSQL("UPDATE terpPurchaseDocuments SET PurchaseDocument_Status_Dimension_ID=" & DocumentBase.DocumentStatus.ID.Closed & ", PurchaseDocument_Edit_Status_Dimension_ID=" & DocumentEditStatus.ID.Closed & ", PurchaseDocument_DebtorRelationGuid=@1, PurchaseDocument_DatePayment=" & BusinessProperty.GetTimeStamp(paymentDate, DateFormat.GeneralDate) & ", PurchaseDocument_DateClearing=CONVERT(DATETIME,CONVERT(varchar(10),GETDATE(),102),102) WHERE PurchaseDocument_ID IN (" & commaSeparatedDocumentIds & ")", clearingGuid)

            ' Only documents that belong to the group named in the placeholder receive the
            ' complete invoice status; the other selected documents keep their invoice status.
            dbs.AddSQL(ReplaceSQL("UPDATE terpPurchaseDocuments SET PurchaseDocument_Invoice_Status_Dimension_ID=" & Constants.Purchase.Dimensions.InvoiceStatusComplete.Id & " WHERE PurchaseDocument_ID IN (" & commaSeparatedDocumentIds & ") AND PurchaseDocument_BOID IN ([{GetBusinessObjectMemberIDs(0c3e8197-97e8-4700-8c40-8b5be4c422b4)}])", True, Nothing, False))

            ' Both calls receive the script, so one write mutation and one update server event are
            ' queued per document alongside the SQL.
            For Each docUID As ItemUniqueId In listDocumentsIds
                dbs.AddWriteMutation(docUID.Id.ToString(), docUID.Boid)
                Portal.PostServerEvent(dbs, ServerEventEnum.UpdateEvent, docUID.Id.ToString, docUID.Boid.ToString, Portal.User.ID, Long.MaxValue, "", "")
            Next

            ' Releases the locks inserted at the start of this method, using the same ID list.
            dbs.AddSQL("DELETE FROM tbw2ItemsLocks WHERE ItemLock_Item_ID IN (SELECT PurchaseDocument_ID FROM terpPurchaseDocuments WHERE PurchaseDocument_ID IN (" & commaSeparatedDocumentIds & "))")
        End Sub

        ''' <summary>
        ''' Creates gain / loss on exchange rate documents (if applicable) to compensate
        ''' for the amount differences as a result of 
        ''' </summary>
        Public Sub CreateExchangeRateProfitLossDocuments(dbs As DBScript, companyId As Int64, companySiteId As Int64, accountID As Int64, currencyID As Int64, clearingGuid As String, paymentDate As Date, tbDocuments As BW2Browser.Tools.Table)
            ' Returns early only when the clearing currency equals both the base currency and the
            ' company currency. If it matches just one of them, gain or loss documents may still
            ' be created.
            Dim currencyCalc = CurrencyCalculatorFactory.Instance
            If currencyID = currencyCalc.BaseCurrency.Id AndAlso currencyID = currencyCalc.GetCompanyCurrency(companyId).Id Then
                'When the selected clearing currency is also company and portal currency, no exchange rate profit/loss document creation is needed
                'as the posted payments are in the same currency as the company
                Return
            End If
            ' These input checks come after the early return, so a clearing that needs no exchange
            ' correction accepts a table without the financial account column.
            If tbDocuments Is Nothing OrElse tbDocuments.RowCount = 0 Then Throw New ArgumentNullException("Creditor clearing requires a non-empty table of purchase documents as a parameter")
            If tbDocuments.Columns.Exists("PurchaseDocument_FinancialAccount_ID") = False Then Throw New ArgumentException("Creditor clearing with exchange rate correction requires table of purchase documents passed as a parameter to include financial account column")

            ' Collects the distinct financial accounts in first-seen order. Each account gets its
            ' own balance query and at most one gain or loss document.
            Dim listCreditorFac = New List(Of Int64)
            For i = 0 To tbDocuments.RowCount - 1 ' Select unique creditor ids
                Dim creditorAccountId = CType(tbDocuments.GetValue(i, "PurchaseDocument_FinancialAccount_ID"), Int64)
                If Not listCreditorFac.Contains(creditorAccountId) Then
                    listCreditorFac.Add(creditorAccountId)
                End If
            Next

            For Each creditorAccountId In listCreditorFac
                'Check balance in company / computer currency
                Dim sbSelectBalance As New Text.StringBuilder
                ' BalanceCC and BalanceBC sum the CC and BC total columns with the opposite sign
                ' convention to the zero-net check: the first group is subtracted and the second
                ' group is added.
                sbSelectBalance.Append("SELECT COALESCE(SUM(CASE WHEN PurchaseDocument_BOID IN ([{GetBusinessObjectMemberIDs(4cc37df5-22b3-4e5f-b6d2-7e5a0ea0daab)}])")
                sbSelectBalance.Append(" THEN -PurchaseDocument_AmountTotalCC WHEN PurchaseDocument_BOID IN ([{GetBusinessObjectMemberIDs(6695f1e8-8e7c-4bf0-9cde-94aa4f77da55)}])")
                sbSelectBalance.Append(" THEN PurchaseDocument_AmountTotalCC ELSE 0 END),0) AS BalanceCC")
                sbSelectBalance.Append(", COALESCE(SUM(CASE WHEN PurchaseDocument_BOID IN ([{GetBusinessObjectMemberIDs(4cc37df5-22b3-4e5f-b6d2-7e5a0ea0daab)}])")
                sbSelectBalance.Append(" THEN -PurchaseDocument_AmountTotalBC WHEN PurchaseDocument_BOID IN ([{GetBusinessObjectMemberIDs(6695f1e8-8e7c-4bf0-9cde-94aa4f77da55)}])")
                sbSelectBalance.Append(" THEN PurchaseDocument_AmountTotalBC ELSE 0 END),0) AS BalanceBC")
                ' CASE takes the first matching branch, so a row uses its header FAC total when
                ' the header account matches and otherwise its item FAC amount when the item
                ' account matches. A row never contributes both.
                sbSelectBalance.Append(", COALESCE(SUM(CASE")
                sbSelectBalance.Append(" WHEN PurchaseDocument_BOID IN ([{GetBusinessObjectMemberIDs(4cc37df5-22b3-4e5f-b6d2-7e5a0ea0daab)}]) AND PurchaseDocument_FinancialAccount_ID = ").Append(creditorAccountId)
                sbSelectBalance.Append(" THEN -PurchaseDocument_AmountTotalFAC")
                sbSelectBalance.Append(" WHEN PurchaseDocument_BOID IN ([{GetBusinessObjectMemberIDs(6695f1e8-8e7c-4bf0-9cde-94aa4f77da55)}]) AND PurchaseDocument_FinancialAccount_ID = ").Append(creditorAccountId)
                sbSelectBalance.Append(" THEN PurchaseDocument_AmountTotalFAC")
                sbSelectBalance.Append(" WHEN PurchaseDocument_BOID IN ([{GetBusinessObjectMemberIDs(4cc37df5-22b3-4e5f-b6d2-7e5a0ea0daab)}]) AND PurchaseDocumentItem_FinancialAccount_ID = ").Append(creditorAccountId)
                sbSelectBalance.Append(" THEN -PurchaseDocumentItem_AmountFAC")
                sbSelectBalance.Append(" WHEN PurchaseDocument_BOID IN ([{GetBusinessObjectMemberIDs(6695f1e8-8e7c-4bf0-9cde-94aa4f77da55)}]) AND PurchaseDocumentItem_FinancialAccount_ID = ").Append(creditorAccountId)
                sbSelectBalance.Append(" THEN PurchaseDocumentItem_AmountFAC")
                sbSelectBalance.Append(" ELSE 0 END),0) AS BalanceCreditorFAC")
                sbSelectBalance.Append(" FROM terpPurchaseDocuments LEFT JOIN terpPurchaseDocumentsItems ON PurchaseDocumentItem_ID = PurchaseDocument_ID")
                ' Rows are restricted to the current clearing relation and to documents where this
                ' account appears on the header or the item; deleted documents are excluded.
                sbSelectBalance.Append(" WHERE PurchaseDocument_DebtorRelationGuid = ").Append(CDBStr(clearingGuid)).Append(" AND (PurchaseDocument_FinancialAccount_ID = ")
                sbSelectBalance.Append(creditorAccountId).Append(" OR PurchaseDocumentItem_FinancialAccount_ID = ").Append(creditorAccountId).Append(")")
                sbSelectBalance.Append(" AND PurchaseDocument_Edit_Status_Dimension_ID <> ").Append(DocumentEditStatus.ID.Deleted)

                ' Each account gets its own result set, named saldo_ followed by the account ID,
                ' so the placeholders in the generated-document SQL can refer to this account's
                ' sums.
                dbs.AddSelect($"saldo_{creditorAccountId}", ReplaceSQL(sbSelectBalance.ToString, True, Nothing, False))
                ' Both the gain and loss documents are built and queued now; the If/ElseIf chooses
                ' at execution time which branch runs. BalanceCC of 12.50 runs the gain branch,
                ' -3.00 runs the loss branch, and 0 runs neither.
                dbs.AddIf(DBCondition.NonEmpty, $"SELECT 1 WHERE [{{ResultSet.saldo_{creditorAccountId}.BalanceCC}}] > 0")
                CreateExchangeRateProfitLossDocument(dbs, companyId, companySiteId, accountID, currencyID, clearingGuid, paymentDate, creditorAccountId, True)

                dbs.AddElseIf(DBCondition.NonEmpty, $"SELECT 1 WHERE [{{ResultSet.saldo_{creditorAccountId}.BalanceCC}}] < 0")
                CreateExchangeRateProfitLossDocument(dbs, companyId, companySiteId, accountID, currencyID, clearingGuid, paymentDate, creditorAccountId, False)
                dbs.AddEndIf()
            Next
        End Sub

        ''' <summary>
        ''' Creates a closed gain or loss document with zero amounts and saves it into the script.
        ''' It then queues UPDATEs that overwrite its amounts and rates with this account's saldo
        ''' values once they exist at execution time. The item's GUID is returned.
        ''' </summary>
        Private Function CreateExchangeRateProfitLossDocument(dbs As DBScript, companyId As Int64, companySiteId As Int64, accountID As Int64, currencyID As Int64, clearingGuid As String, paymentDate As Date, creditorAccountId As Int64, isProfit As Boolean) As String
            Dim currencyCalc = CurrencyCalculatorFactory.Instance
            ' The exchange-difference financial account is read from the company record through
            ' the portal cache and placed on the document header.
            Dim exchangeFinancialAccount = Portal.Cache.GetItemID(companyId, "[{Company_ExchangeRateDiff_FinancialAccount_ID}]")
            Dim profitLossDocumentGuid As String = If(isProfit, Constants.Purchase.Objects.CreditorGainOnExchange.Guid, Constants.Purchase.Objects.CreditorLossOnExchange.Guid)
            Dim item = Portal.CreateItem(profitLossDocumentGuid, False)
            item.Properties("PurchaseDocument_Company_ID").Value = companyId
            item.Properties("PurchaseDocument_CompanySite_ID").Value = companySiteId
            item.Properties("PurchaseDocument_Account_ID").Value = accountID
            ' The generated document is in company currency, not the clearing currency, which is
            ' why its amount columns receive the BalanceCC sums below.
            item.Properties("PurchaseDocument_Currency_ID").Value = currencyCalc.GetCompanyCurrency(companyId).Id
            item.Properties("PurchaseDocument_FinancialAccount_ID").Value = exchangeFinancialAccount
            item.Properties("PurchaseDocument_Personnel_ID").Value = Portal.User.ID
            item.Properties("PurchaseDocument_Date").Value = paymentDate
            item.Properties("PurchaseDocument_DatePayment").Value = paymentDate
            item.Properties("PurchaseDocument_DateClearing").Value = Date.Today
            item.Properties("PurchaseDocument_DebtorRelationGuid").Value = clearingGuid
            ' Amounts start at zero because the real values exist only after the saldo select has
            ' run; the UPDATEs queued after saving fill them in.
            item.Properties("PurchaseDocument_AmountTotal").ManagedValue = 0
            item.Properties("PurchaseDocument_AmountTax").ManagedValue = 0
            item.Properties("PurchaseDocumentItem_Amount").ManagedValue = 0
            item.Properties("PurchaseDocumentItem_AmountTax").ManagedValue = 0
            ' The item line points at the creditor account being corrected, while the header uses
            ' the exchange-difference account.
            item.Properties("PurchaseDocumentItem_FinancialAccount_ID").Value = creditorAccountId
            item.Properties("PurchaseDocumentItem_Taxcode_ID").Value = Nothing
            item.Properties("PurchaseDocument_Status_Dimension_ID").Value = DocumentBase.DocumentStatus.ID.Closed
            item.Properties("PurchaseDocument_Edit_Status_Dimension_ID").Value = DocumentEditStatus.ID.Closed

            Dim exchangeSQL As String = Nothing
            Dim exchangeSQLItem As String = Nothing
            ' When the company currency equals the base currency, all three rates are 1. Otherwise
            ' each rate is BalanceBC / BalanceCC; for example, BalanceBC 110.00 over BalanceCC
            ' 100.00 gives 1.1. BalanceCC is nonzero whenever these statements run, because the
            ' surrounding branch requires it to be above or below 0.
            If currencyCalc.GetCompanyCurrency(companyId).Id = currencyCalc.BaseCurrency.Id Then
                'Taking the input currency rate (ManagedValue) used when items were entered in the documents would normally be better.
                'But in the case this is a linked purchase invoice and the creditor account for this invoice was originally on an invoice
                'in a different currency:
                '-rate input with the invoice is correct for this invoice
                '-when cleared a gain-loss-on-exchange document is made with the locally calculated CurrencyRate by using amounts saved in the clear report - line data
                '-since no input rate was given for this amount on this loedoi the e.g. PurchaseDocumentItem_CurrencyRate - EUR rate for the 2nd invoice will be recalculated
                '-this recalculation uses ICurrencyCalculatorAdapter.CalculateCurrencyRate with IgnoreInputRate = True
                '-such that the new loedoi.PurchaseDocumentItem_CurrencyRate = loedoi.PurchaseDocument_CurrencyRate = C.PurchaseDocument_CurrencyRate from the clear report
                '-the same rates and amounts then get sent into the ledger so that gl-on-ex balances correctly
                exchangeSQL = ", PurchaseDocument_CC_CurrencyRate = 1" + ", PurchaseDocument_FAC_CurrencyRate = 1" + ", PurchaseDocument_CurrencyRate = 1"
            Else
                exchangeSQL = ", PurchaseDocument_CC_CurrencyRate = [{ResultSet.saldo_" & creditorAccountId & ".BalanceBC}] / [{ResultSet.saldo_" & creditorAccountId & ".BalanceCC}]" +
                    ", PurchaseDocument_FAC_CurrencyRate =[{ResultSet.saldo_" & creditorAccountId & ".BalanceBC}] / [{ResultSet.saldo_" & creditorAccountId & ".BalanceCC}]" +
                    ", PurchaseDocument_CurrencyRate = [{ResultSet.saldo_" & creditorAccountId & ".BalanceBC}] / [{ResultSet.saldo_" & creditorAccountId & ".BalanceCC}]"
            End If

            ' The item's FAC currency is read back after its properties are set. The item FAC
            ' amount is then 0 when that currency matches the clearing currency, BalanceCC when it
            ' matches the company currency, and BalanceBC when it matches the base currency. In
            ' any other case the match is logged and BalanceCreditorFAC is used.
            Dim currencyItemPresent As Int64 = item.Properties("PurchaseDocumentItem_FAC_Currency_ID").Value
            If currencyItemPresent = currencyID Then
                exchangeSQLItem = ", PurchaseDocumentItem_AmountFAC = 0"
            ElseIf currencyItemPresent = CType(item.Properties("PurchaseDocument_Currency_ID").Value, Int64) Then
                exchangeSQLItem = ", PurchaseDocumentItem_AmountFAC = [{ResultSet.saldo_" & creditorAccountId & ".BalanceCC}]"
            ElseIf currencyItemPresent = currencyCalc.BaseCurrency.Id Then
                exchangeSQLItem = ", PurchaseDocumentItem_AmountFAC = [{ResultSet.saldo_" & creditorAccountId & ".BalanceBC}]"
            Else
                Portal.Trace.Log($"Exchange rate profit-loss document is created for debtor account currency [{currencyItemPresent}], which differs from the clearing, company and portal currencies", Me)
                exchangeSQLItem = ", PurchaseDocumentItem_AmountFAC = [{ResultSet.saldo_" & creditorAccountId & ".BalanceCreditorFAC}]"
            End If

            ' Saving queues the insert of the new document. The UPDATEs that follow find its row
            ' by resolving the item GUID within the same script, so they must be queued after this
            ' call.
            item.SaveAndCloseToDBScript(dbs, False)
            If isProfit Then
                ' Gain case: the header totals take BalanceCC, and BalanceBC for the BC total,
                ' unchanged. The input rate is set to 1 and the rate clause chosen above is
                ' appended.
                dbs.AddSQL("UPDATE terpPurchaseDocuments SET PurchaseDocument_AmountTotal = [{ResultSet.saldo_" & creditorAccountId & ".BalanceCC}], PurchaseDocument_AmountTotalFAC = [{ResultSet.saldo_" & creditorAccountId & ".BalanceCC}], PurchaseDocument_AmountTotalCC = [{ResultSet.saldo_" & creditorAccountId & ".BalanceCC}], PurchaseDocument_AmountTotalBC = [{ResultSet.saldo_" & creditorAccountId & ".BalanceBC}], PurchaseDocument_Input_CurrencyRate = 1" + exchangeSQL + " WHERE PurchaseDocument_ID = " & ResolveID.FromGuid(dbs, item.GUID))
                dbs.AddSQL("UPDATE terpPurchaseDocumentsItems SET PurchaseDocumentItem_Amount = [{ResultSet.saldo_" & creditorAccountId & ".BalanceCC}]" & exchangeSQLItem & ", PurchaseDocumentItem_AmountCC = [{ResultSet.saldo_" & creditorAccountId & ".BalanceCC}], PurchaseDocumentItem_AmountBC = [{ResultSet.saldo_" & creditorAccountId & ".BalanceBC}]" & "" & " WHERE PurchaseDocumentItem_ID = " & ResolveID.FromGuid(dbs, item.GUID))
            Else
                ' Loss case: the same columns receive the negated sums, so a BalanceCC of -3.00 is
                ' stored as a total of 3.00.
                dbs.AddSQL("UPDATE terpPurchaseDocuments SET PurchaseDocument_AmountTotal = -1 * [{ResultSet.saldo_" & creditorAccountId & ".BalanceCC}], PurchaseDocument_AmountTotalFAC = -1 * [{ResultSet.saldo_" & creditorAccountId & ".BalanceCC}], PurchaseDocument_AmountTotalCC = -1 * [{ResultSet.saldo_" & creditorAccountId & ".BalanceCC}], PurchaseDocument_AmountTotalBC = -1 * [{ResultSet.saldo_" & creditorAccountId & ".BalanceBC}], PurchaseDocument_Input_CurrencyRate = 1" + exchangeSQL + " WHERE PurchaseDocument_ID = " & ResolveID.FromGuid(dbs, item.GUID))
                dbs.AddSQL("UPDATE terpPurchaseDocumentsItems SET PurchaseDocumentItem_Amount = -1 * [{ResultSet.saldo_" & creditorAccountId & ".BalanceCC}]" & exchangeSQLItem & " * (-1), PurchaseDocumentItem_AmountCC = -1 * [{ResultSet.saldo_" & creditorAccountId & ".BalanceCC}], PurchaseDocumentItem_AmountBC = -1 * [{ResultSet.saldo_" & creditorAccountId & ".BalanceBC}]" & "" & " WHERE PurchaseDocumentItem_ID = " & ResolveID.FromGuid(dbs, item.GUID))
            End If

            Return item.GUID
        End Function

        ''' <summary>
        ''' Spreads an open balance over the cost lines of the cleared invoices. It creates one
        ''' closed document per group returned by GetInvoiceLinesGroupedSql, each taking a share of
        ''' |balance| proportional to that group's amount. Rounding leftovers go to the group
        ''' processed last. All documents carry the clearing GUID, so the caller's relation-wide
        ''' check includes them.
        ''' </summary>
        Private Sub CreateCostReductionOrAdditionalCost(dbs As DBScript, documentIds As IEnumerable(Of ItemUniqueId), clearingGuid As String, paymentDate As Date,
                                                        balance As Decimal, profitAndLossFinancialAccountId As Long, financialAccountText As String, commonTaxCodeId As Nullable(Of Long))
            ' A zero balance or a missing profit-and-loss account is rejected before any query
            ' runs.
            If balance = 0 Then Throw New ArgumentException("Cost reduction / additional costs requires non-zero balance!")
            If profitAndLossFinancialAccountId = 0 Then Throw New ArgumentException("Cost reduction / additional costs requires profit loss financial account!")

            AssertCommonTaxcodeId(commonTaxCodeId)

            ' Both queries are fetched together. The first document's header, joined to its
            ' company, supplies the company, site, account, contact, project, currency and bank
            ' account for every generated document.
            Dim tb = Portal.GetTables(
                {"SELECT * FROM terpPurchaseDocuments JOIN terpCompanies ON Company_ID=PurchaseDocument_Company_ID" & " WHERE PurchaseDocument_ID=" & documentIds.First.Id,
                 GetInvoiceLinesGroupedSql(documentIds.Select(Function(x) x.Id), commonTaxCodeId)})
            Dim cost As Tools.Table = tb(0)
            Dim costsGroupedByFinancialAccount As Tools.Table = tb(1)
            ' Reached when the first listed ID matches no purchase document.
            If cost.RowCount = 0 Then Throw New ArgumentException("Additional costs / cost reduction requires at least one purchase document!")

            'Total of costs is required to calculate the relative share of each cost in the total
            'and thus how much of the reduction must be assigned to that cost
            Dim totalOfCosts As Decimal = 0
            ' Magnitudes are summed, so each group's share depends on the size of its amount and
            ' not on its sign.
            For i = 0 To costsGroupedByFinancialAccount.RowCount - 1
                Dim costLine = Math.Abs(CDec(costsGroupedByFinancialAccount.GetValue(i, "Amount")))
                totalOfCosts += costLine
            Next

            'Validate that there is at least one item to correct
            If totalOfCosts = 0 Then Throw New Exception(Portal.Translation.GetFieldCurrentCaption("ClearingPayment.Creditors.ZeroOutstandingItemsBalance", Nothing))

            ' A positive balance produces additional-expense documents and a negative one
            ' expense-reduction documents; in both cases the amounts written are magnitudes.
            Dim strBoid = If(balance > 0,
                             Constants.Purchase.Objects.AdditionalExpense.Guid,
                             Constants.Purchase.Objects.ExpenseReduction.Guid)

            Dim remainingValueToDistribute = Math.Abs(balance)

            'Distribute increase/reduction proportionally between the items.
            For i = costsGroupedByFinancialAccount.RowCount - 1 To 0 Step -1
                ' The loop runs from the last group down to index 0, so index 0 is processed last
                ' and absorbs whatever rounding left over.
                Dim item = Portal.CreateItem(strBoid, False)
                ' GetValue without a row index reads the header values from the first-document
                ' query above.
                item.Properties("PurchaseDocument_Company_ID").Value = cost.GetValue("PurchaseDocument_Company_ID")
                item.Properties("PurchaseDocument_CompanySite_ID").Value = cost.GetValue("PurchaseDocument_CompanySite_ID")
                item.Properties("PurchaseDocument_Date").Value = paymentDate
                item.Properties("PurchaseDocument_Account_ID").Value = cost.GetValue("PurchaseDocument_Account_ID")
                item.Properties("PurchaseDocument_AccountContact_ID").Value = cost.GetValue("PurchaseDocument_AccountContact_ID")
                item.Properties("PurchaseDocument_Project_ID").Value = cost.GetValue("PurchaseDocument_Project_ID")
                item.Properties("PurchaseDocument_Currency_ID").Value = cost.GetValue("PurchaseDocument_Currency_ID")
                item.Properties("PurchaseDocument_BankAccount_ID").Value = cost.GetValue("PurchaseDocument_BankAccount_ID")
                item.Properties("PurchaseDocument_FinancialAccount_ID").Value = profitAndLossFinancialAccountId
                item.Properties("PurchaseDocument_Subject").Value = financialAccountText
                Dim amountToAllocate As Decimal = 0
                ' Example: groups of 100, 100 and 100 (total 300) with a balance of 10.00. Index 2
                ' gets round(10 x 100 / 300, 2) = 3.33, leaving 6.67. Index 1 gets 3.33, leaving
                ' 3.34. Index 0 takes the full 3.34, so the shares add up to exactly 10.00.
                Dim costLineSum = Math.Abs(CDec(costsGroupedByFinancialAccount.GetValue(i, "Amount")))
                'Round the allocated amount to 2 decimal places
                amountToAllocate = Math.Round(Math.Abs(balance) * costLineSum / totalOfCosts, 2)

                ' Caps a share at what is left, since earlier shares rounded upward could
                ' otherwise overshoot the balance.
                If remainingValueToDistribute < amountToAllocate Then
                    amountToAllocate = remainingValueToDistribute
                ElseIf i = 0 Then 'All residual ammount of balance is attributed to the last item (rounding issues)
                    amountToAllocate = remainingValueToDistribute
                End If
                remainingValueToDistribute -= amountToAllocate

                Dim taxAmount = 0D

                ' A tax code of 0 splits out no tax. Otherwise the allocated share is treated as
                ' gross: the tax contained in it is computed, and the net line amount is the share
                ' minus that tax.
                Dim taxcodeId As Int64 = costsGroupedByFinancialAccount.GetValue(i, "Runtime_Taxcode_ID")
                If taxcodeId <> 0 Then
                    taxAmount = Nortavex.ContainerFactory.GetItem(Of ITaxCalculator)(Nothing).GetTaxGross(taxcodeId, amountToAllocate)
                End If

                item.Properties("PurchaseDocumentItem_Amount").ManagedValue = amountToAllocate - taxAmount
                item.Properties("PurchaseDocument_AmountTotal").ManagedValue = amountToAllocate
                item.Properties("PurchaseDocument_AmountTax").ManagedValue = taxAmount
                item.Properties("PurchaseDocumentItem_AmountTax").ManagedValue = taxAmount
                item.Properties("PurchaseDocument_Personnel_ID").Value = Portal.User.ID
                item.Properties("PurchaseDocument_DatePayment").Value = paymentDate
                item.Properties("PurchaseDocument_DateClearing").Value = Date.Today
                item.Properties("PurchaseDocument_DebtorRelationGuid").Value = clearingGuid
                ' The item account is the header financial account of the grouped invoices, while
                ' this document's header uses the profit-and-loss account passed in.
                item.Properties("PurchaseDocumentItem_FinancialAccount_ID").Value = costsGroupedByFinancialAccount.GetValue(i, "Runtime_FinancialAccount_ID")
                item.Properties("PurchaseDocumentItem_Taxcode_ID").Value = taxcodeId
                item.Properties("PurchaseDocument_Status_Dimension_ID").Value = DocumentBase.DocumentStatus.ID.Closed
                item.Properties("PurchaseDocument_Edit_Status_Dimension_ID").Value = DocumentEditStatus.ID.Closed
                item.SaveAndCloseToDBScript(dbs, False)
                ' Once the balance is used up before index 0, the loop ends after saving the
                ' current document, and the remaining groups get none.
                If remainingValueToDistribute <= 0 AndAlso i > 0 Then
                    ' When remainingValue is zero, we could exit the loop in order not to save item with 0 amount
                    ' but this could create skew on the tests. We want to restrain from messing too much with the current tests,
                    ' most of which have only one cost account per one invoice.
                    Portal.Trace.Log("Remainding saldo for a creditor clearing payment has reached zero before the amount has been divided between all tax codes.", Nothing)
                    Exit Sub
                End If
            Next
        End Sub

        ''' <summary>
        ''' Builds the grouping query. Rows are grouped per invoice header account and item tax
        ''' code, or per account only when a common tax code is given; that code then appears as a
        ''' constant in every row. Each row sums the gross item amounts, meaning net plus tax.
        ''' </summary>
        Private Function GetInvoiceLinesGroupedSql(documentIds As IEnumerable(Of Long), taxCodeId As Nullable(Of Int64)) As String
            ' Create select statement which will create summarization for each account / taxcode combination for additional costs
            Dim strSql = "SELECT PurchaseDocument_FinancialAccount_ID AS Runtime_FinancialAccount_ID, "
            If taxCodeId.HasValue Then
                ' The common tax code is appended as a numeric literal, so the Runtime_Taxcode_ID
                ' column holds the same value in every row.
                strSql &= taxCodeId
            Else
                strSql &= "PurchaseDocumentItem_Taxcode_ID"
            End If
            strSql &= " AS Runtime_Taxcode_ID"
            strSql &= ", SUM(PurchaseDocumentItem_Amount + PurchaseDocumentItem_AmountTax) AS Amount"
            strSql &= " FROM terpPurchaseDocuments JOIN terpPurchaseDocumentsItems ON PurchaseDocumentItem_PurchaseDocument_ID=PurchaseDocument_ID"
            strSql &= " WHERE PurchaseDocumentItem_BOID IN ([{GetBusinessObjectMemberIDs(0a07906d-74f6-491f-8faf-8a8c899f7297)}])"
            strSql &= " AND PurchaseDocument_ID IN (" & String.Join(",", documentIds) & ")"
            strSql &= " AND PurchaseDocument_BOID IN ([{GetBusinessObjectMemberIDs(0c3e8197-97e8-4700-8c40-8b5be4c422b4)}])"
            ' Lines without an account or a tax code are left out, so they take no share of the
            ' balance.
            strSql &= " AND PurchaseDocumentItem_FinancialAccount_ID IS NOT NULL"
            strSql &= " AND PurchaseDocumentItem_Taxcode_ID IS NOT NULL"
            strSql &= " GROUP BY PurchaseDocument_FinancialAccount_ID"
            If Not taxCodeId.HasValue Then
                strSql &= ", PurchaseDocumentItem_Taxcode_ID"
            End If
            ' Groups whose net sum is zero or negative are dropped. If no group remains, the
            ' caller's totalOfCosts check raises the zero-outstanding-items error.
            strSql &= " HAVING SUM(PurchaseDocumentItem_Amount)>0"
            Return ReplaceSQL(strSql, False, Nothing, False)
        End Function
        ''' <summary>
        ''' Undo clearing payment by deletion of clearing and exchange profit/loss documents and updating the close status
        ''' of the cleared documents based on difference between cleared amount and document total
        ''' </summary>
        ''' <param name="documentIds">list of documents that were cleared as single payment clearing</param>
        Public Sub UndoClearingPayment(documentIds As IEnumerable(Of Long)) Implements ICreditorClearingService.UndoClearingPayment
            ' Delegates to the shared undo routine with the purchase arguments. These are the
            ' clearable creditor group, the generated document types, the released document
            ' status, and the invoice group with its not-paid status.
            UndoClearingPaymentInternal(documentIds, "Purchase", Constants.Purchase.Groups.ClearableCreditorDocuments.Guid, GetClearingGeneratedDocumentBoids(),
                                      Constants.Purchase.Dimensions.DocumentStatusReleased.Id, Constants.Purchase.Groups.Invoices.Guid, Constants.Purchase.Dimensions.InvoiceStatusNotPaid.Id)
        End Sub
        Public Function GetUndoClearingPaymentHasDocumentsToDelete(documentIds As IEnumerable(Of Long)) As Boolean Implements ICreditorClearingService.GetUndoClearingPaymentHasDocumentsToDelete
            ' Receives the same set of generated document types as UndoClearingPayment.
            Return GetUndoClearingPaymentHasDocumentsToDeleteInner("Purchase", documentIds, GetClearingGeneratedDocumentBoids())
        End Function
        ''' <summary>
        ''' Lists the document types this class creates during clearing. Additional expense and
        ''' expense reduction come from CreateCostReductionOrAdditionalCost; gain and loss on
        ''' exchange come from CreateExchangeRateProfitLossDocument. A new set is built on each
        ''' call.
        ''' </summary>
        Private Function GetClearingGeneratedDocumentBoids() As HashSet(Of Long)
            Return New HashSet(Of Long) From {
                                        Constants.Purchase.Objects.AdditionalExpense.Id,
                                        Constants.Purchase.Objects.ExpenseReduction.Id,
                                        Constants.Purchase.Objects.CreditorGainOnExchange.Id,
                                        Constants.Purchase.Objects.CreditorLossOnExchange.Id
                                       }
        End Function
    End Class
End Namespace
