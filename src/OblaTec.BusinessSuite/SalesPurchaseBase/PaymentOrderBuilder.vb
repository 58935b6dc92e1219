' Turns a selection of sales or purchase documents into payment orders. It loads each document's
' amounts, bank account, currency and payment condition in one query. It rejects documents that
' are not released or are already paid or in a payment order, and computes each discounted amount
' for the chosen payment date. CreatePaymentOrders drives the flow: it validates the lines, groups
' them by bank account and currency, and for each group generates an ISO 20022 file, optionally
' writes it to disk, and queues the order, its items and the document updates into one database
' script run in a single transaction. Files written before a failure are deleted again.
Imports System.IO
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools
Imports Nortavex
Imports Nortavex.Business
Imports Nortavex.Business.Finance
Imports Nortavex.Business.Finance.Messages
Imports Nortavex.Business.Finance.PaymentOrders
Imports Nortavex.Business.Finance.PaymentUtils
Imports Nortavex.Diagnostics
Imports Nortavex.Diagnostics.Extensions

Namespace SalesPurchaseBase
    Public Class PaymentOrderBuilder
        ''' <summary>
        ''' "Sales" or "Purchase"; concatenated into table names such as terpSalesDocuments and
        ''' column names such as SalesDocument_ID in every query and property access below.
        ''' </summary>
        Private prefix As String
        ''' <summary>
        ''' Status column of the document that is read when checking lines and set to "in payment
        ''' order" when the order is created.
        ''' </summary>
        Private paymentStatusPropertyName As String
        Private paymentOrderGuid As String
        Private paymentOrderItemGuid As String
        ''' <summary>
        ''' Taken from the sender in the constructor; later code also uses sender.Portal directly,
        ''' which is the same object.
        ''' </summary>
        Dim portal As Portal
        Dim sender As BusinessItem

        ''' <summary>
        ''' Shared by all instances, so every builder logs to the same trace source.
        ''' </summary>
        Private Shared ts As New TraceSource("Business.Financials.Payments")


        ''' <summary>
        ''' Any prefix other than "Sales" or "Purchase" leaves the status property name and both
        ''' object guids as Nothing, so later queries and item creation depend on one of these two
        ''' values.
        ''' </summary>
        Sub New(ByVal prefix As String, sender As BusinessItem)
            Me.prefix = prefix
            Me.portal = sender.Portal
            Me.sender = sender
            Select Case prefix
                Case "Sales"
                    paymentStatusPropertyName = "SalesDocument_Remittance_Status_Dimension_ID"
                    paymentOrderGuid = Constants.Sales.Objects.PaymentOrder.Guid
                    paymentOrderItemGuid = Constants.Sales.Objects.PaymentOrderItem.Guid
                Case "Purchase"
                    paymentStatusPropertyName = "PurchaseDocument_Invoice_Status_Dimension_ID"
                    paymentOrderGuid = Constants.Purchase.Objects.PaymentOrder.Guid
                    paymentOrderItemGuid = Constants.Purchase.Objects.PaymentOrderItem.Guid
            End Select
        End Sub

        ''' <summary>
        ''' Returns one line per document, keyed by document id, combining the caller's amount and
        ''' payment date with database values and the discount for that date. If any document fails
        ''' the release or payment checks, the whole call throws and no lines are returned.
        ''' </summary>
        Public Function CreatePaymentOrderLineData(documents As IEnumerable(Of PaymentOrderDocumentData)) As Dictionary(Of Long, PaymentOrderLineData)
            Dim paymentOrderLineDatas As New Dictionary(Of Long, PaymentOrderLineData)

            Dim documentsIds As Long() = documents.Select(Function(x) x.DocumentId).ToArray()

            'Alle weitere documentdaten ermitteln
            Dim s = String.Join(",", documentsIds)

            ' The payment condition and currency modifier columns are loaded here so
            ' CalculateDiscountForDocument can read them from the same row instead of querying
            ' again.
            Dim tableColumns = prefix + "Document_Company_ID, " + prefix + "Document_ID, " + prefix + "Document_BOID, " +
            prefix + "Document_Date, " + prefix + "Document_Number, " + prefix + "Document_AmountTotal, " + prefix + "Document_Currency_ID, " + prefix + "Document_BankAccount_ID, " + prefix + "Document_Account_ID, " +
            prefix + "Document_Edit_Status_Dimension_ID, " + prefix + "Document_Company_ID, " + paymentStatusPropertyName + ", " + prefix + "Document_PaymentOrder_ID, " + prefix + "Document_Paid, " +
            "BankAccount_PaymentFile_Type_Dimension_ID, " +
            "BankAccount_Ebics_ExternalConnector_ID, " +
            "PaymentCondition_DiscountDays, PaymentCondition_DiscountPercent, Currency_" & prefix & "Mod"
            ' Documents without a bank account, payment detail or currency drop out because of the
            ' inner joins, which the row count check turns into an exception. The payment
            ' condition is a left join, so documents without one still return a row.
            Dim tableRestOfSql = " FROM terp" + prefix + "Documents " +
            "INNER JOIN terpBankAccounts ON " + prefix + "Document_BankAccount_ID=BankAccount_ID " +
            "INNER JOIN terpAccountsPaymentDetails ON " + prefix + "Document_AccountPaymentDetail_ID=AccountPaymentDetail_ID " +
                     "INNER JOIN terpCurrencies ON " & prefix & "Document_Currency_ID=Currency_ID " &
                      "LEFT JOIN terpPaymentConditions ON " & prefix & "Document_PaymentCondition_ID=PaymentCondition_ID " &
                      "WHERE " + prefix + "Document_ID IN (" + s + ")"

            Dim documentsOrderBy = " ORDER BY " & prefix & "Document_BankAccount_ID, " & prefix & "Document_Currency_ID"
            Dim docDataTable As Table = portal.GetTable("SELECT " & tableColumns & tableRestOfSql & documentsOrderBy)
            ' Row count must match the input count. For example, passing ids 5 and 5 yields one
            ' row against a count of two and throws, as does an unknown id.
            If documents.Count <> docDataTable.RowCount Then Throw New ArgumentException("Faled to load document data")
            For i As Integer = 0 To docDataTable.RowCount - 1
                Dim documentId As Long = CLng(docDataTable.GetValue(i, prefix + "Document_ID"))
                Dim invoiceEditStatusDimensionId As Long = CLng(docDataTable.GetValue(i, prefix + "Document_Edit_Status_Dimension_ID"))
                Dim documentPaymentOrderId As Long = CLng(docDataTable.GetValue(i, prefix + "Document_PaymentOrder_ID"))
                Dim documentPaid As Boolean = CBool(docDataTable.GetValue(i, prefix + "Document_Paid"))
                Dim statusDimension As Long = CLng(docDataTable.GetValue(i, paymentStatusPropertyName))
                ' Only documents whose edit status is the released dimension pass; the first
                ' failing row aborts the whole call.
                If Not invoiceEditStatusDimensionId = Constants.Purchase.Dimensions.EditStatusReleased.Id Then Throw New LocalizableException("DocumentNotReleased", "Document is not released")
                ' Rejects a document already linked to a payment order, already flagged as paid,
                ' or whose status is in payment order or complete. CreatePaymentOrder sets exactly
                ' these fields, so a document cannot be put into two orders.
                If documentPaymentOrderId <> 0 OrElse documentPaid OrElse statusDimension = Constants.Purchase.Dimensions.InvoiceStatusInPaymentOrder.Id OrElse statusDimension = Constants.Purchase.Dimensions.InvoiceStatusComplete.Id Then Throw New LocalizableException("DocumentWithStatusDTAerfasst", "Document is in status ""Payment order""")
                Dim documentBoId As Long = CLng(docDataTable.GetValue(i, prefix + "Document_BOID"))
                Dim docCurrencyId As Long = CLng(docDataTable.GetValue(i, prefix + "Document_Currency_ID"))
                Dim bankAccountId As Long = CLng(docDataTable.GetValue(i, prefix + "Document_BankAccount_ID"))
                Dim accountId As Long = CLng(docDataTable.GetValue(i, prefix + "Document_Account_ID"))
                Dim docNumber As String = CStr(docDataTable.GetValue(i, prefix + "Document_Number"))
                Dim companyId As Long = CLng(docDataTable.GetValue(i, prefix + "Document_Company_ID"))
                Dim paymentFileTypeId As Long = CLng(docDataTable.GetValue(i, "BankAccount_PaymentFile_Type_Dimension_ID"))
                Dim paymentExternalConnectorId As Long = CLng(docDataTable.GetValue(i, "BankAccount_Ebics_ExternalConnector_ID"))
                Dim paymentLineData As PaymentOrderLineData
                ' Marks the line as a payment draft when the document's business object id is the
                ' payment draft object.
                Dim isPaymentDraft As Boolean = documentBoId = Constants.Purchase.Objects.PaymentDraft.Id

                ' Looks up the caller's entry by id because the table rows are ordered by bank
                ' account and currency, not in input order.
                Dim doc = documents.FirstOrDefault(Function(x) x.DocumentId = documentId)
                ' Uses row i of the same table, so the discount is computed from the values just
                ' checked.
                Dim paymentAmountDiscount = CalculateDiscountForDocument(documentId, prefix, doc.PaymentDate, docDataTable, i)
                paymentLineData = New PaymentOrderLineData(documentId, documentBoId, doc.Amount, paymentAmountDiscount.Discount, docCurrencyId, bankAccountId, accountId, docNumber, doc.PaymentDate,
                paymentAmountDiscount.Amount, 0, companyId, isPaymentDraft)
                paymentLineData.PaymentFileType = paymentFileTypeId
                ' A non-zero connector id counts as EBICS; such groups do not need a save folder
                ' or a file on disk.
                paymentLineData.HasEbicsConnector = paymentExternalConnectorId <> 0
                paymentOrderLineDatas.Add(documentId, paymentLineData)
            Next
            Return paymentOrderLineDatas
        End Function

        'Erstellen von PaymentOrders
        '@return Gibt true zurueck, wenn die Operation erfogreich ist
        Public Function CreatePaymentOrders(paymentDocumentsData() As PaymentOrderDocumentData, GetFileSaveFolderPath As Func(Of String)) As Boolean
            Dim result As Boolean = False
            ' Collects every path written by CreatePaymentOrderForGroup so the catch block can
            ' delete them if anything fails later.
            Dim createdFiles = New List(Of String)()

            Try
                If paymentDocumentsData.Count = 0 Then Throw New LocalizableException("NoneInvoicesSelected", "No invoice was selected for payment")
                'Dictionary<DocumentId, PaymentOrderLineData>
                Dim paymentLinesData = CreatePaymentOrderLineData(paymentDocumentsData)
                Dim paymentLinesDataIds As Long() = paymentLinesData.Keys.ToArray()
                If paymentLinesData.Count = 0 Then Throw New LocalizableException("CashPaymentsSelectedOnly", "Only cash payments selected") 'Alle selektierten Rechnungen werden in bar bezahlt
                ' The first line's company is the reference that every other line must match.
                Dim companyId As Long = paymentLinesData.Values.FirstOrDefault().CompanyId
                'Pruefen, ob alle ausgewahlten Rechnungen fuer die selbe Firma erstellt sind  
                Dim noEbicsInvoicesExists As Boolean = False
                ' All checks run before the script or any file is created, so a rejected selection
                ' leaves nothing behind.
                For Each data As PaymentOrderLineData In paymentLinesData.Values
                    If data.PaymentFileType = 0 Then
                        Dim noFileTypeException As New LocalizableException("BankAccountWithoutPaymentFileType", "The following Bank Account has no Payment File Type: [{BankAccountId:Long}]")
                        noFileTypeException.LocalizableMessage.SetId("BankAccountId", data.BankAccountId)
                        Throw noFileTypeException
                    End If
                    If data.CompanyId <> companyId Then Throw New LocalizableException("PaymentOrderForDifferentCompanies", "It is not possible to process invoices of different companies into one payment order.")
                    If data.Amount = 0 Then Throw New LocalizableException("PurchaseInvoiceZeroTotalAmountError", "Accounts payable invoices can not be released and converted into a payment order if the invoice amount is zero.")
                    ' Becomes true as soon as one line's bank account has no EBICS connector; only
                    ' then is the caller asked for a save folder.
                    noEbicsInvoicesExists = noEbicsInvoicesExists OrElse Not data.HasEbicsConnector
                Next
                'Erstellte Daten gruppieren:
                'Alle selbe FileTyp
                'Alle selbe Bankkonto
                'Alle selbe Waehrung
                'PaymentOrder mit group erstellen
                'PaymentOrderItem mit der Payment Item
                Using dbs = portal.CreateDBScript
                    ' Everything queued for all groups is committed together when Execute runs;
                    ' nothing reaches the database before that call.
                    dbs.AddBeginTransaction()
                    dbs.AddCommitAllTransactionsOnExecute()
                    Dim savePath As String = Nothing
                    If noEbicsInvoicesExists Then
                        savePath = GetFileSaveFolderPath.Invoke()
                        If String.IsNullOrEmpty(savePath) Then
                            ' Leaving here disposes the script without executing it, and no files
                            ' have been written yet, so nothing persists.
                            Return False
                        End If
                    End If
                    Dim paymentsGroup = GetPaymentOrderDocumentsGrouped(paymentLinesData)
                    For Each group As List(Of Long) In paymentsGroup
                        ' The Where is lazy and uses a linear Contains on the group, so it is
                        ' re-evaluated each time the group's documents are enumerated.
                        Dim filteredDocuments = paymentLinesData.Values.ToList().Where(Function(x) group.Contains(x.Id))
                        CreatePaymentOrderForGroup(dbs, filteredDocuments, savePath, createdFiles)
                    Next


                    ' Files were already written by this point, so if Execute throws, the catch
                    ' block removes them again.
                    dbs.Execute()
                    result = True
                End Using
            Catch ex As Exception
                ' Logs to both the shared trace source and the portal's trace before cleanup.
                ts.Error1(ex, "Error during payment order creation")
                sender.Portal.Trace.Log(ex, Me)
                ' Errors while deleting files are ignored so the original exception is still
                ' handled below.
                Try
                    If createdFiles IsNot Nothing Then
                        For i As Integer = 0 To createdFiles.Count - 1
                            Dim createdFile = createdFiles(i)
                            If File.Exists(createdFile) Then
                                File.Delete(createdFile)
                            End If
                        Next
                    End If
                Catch
                End Try
                ' A bare Throw rethrows the LocalizableException with its stack; every other
                ' exception falls through, and the function returns False.
                If TypeOf ex Is LocalizableException Then Throw
            End Try

            Return result
        End Function


        ''' <remarks>Try for one group call CreatePaymentOrderForGroup for each group</remarks>
        Private Function CreatePaymentOrderForGroup(dbs As DBScript, groupPaymentDocuments As IEnumerable(Of PaymentOrderLineData), fileSaveFolderPath As String, createdFiles As List(Of String)) As Boolean
            Dim bankAccountCode As String = sender.Portal.Cache.GetItemTextShort(groupPaymentDocuments.FirstOrDefault().BankAccountId)
            Dim currencyName As String = sender.Portal.Cache.GetItemTextShort(groupPaymentDocuments.FirstOrDefault().CurrencyId)
            Dim processingDate As Date = groupPaymentDocuments.FirstOrDefault().PaymentDate
            Dim defaultPaymentItemStatus As PaymentOrderItemStatus = PaymentOrderItemStatus.Processing
            ' Maps each document id to its payment date and the caller's amount; this is the input
            ' the data provider turns into a payment instruction.
            Dim documentsDictionary As New Dictionary(Of Long, PaymentDocumentInfo)()
            Dim paymentFile As PaymentGeneratorResult
            For Each paymentDocument As PaymentOrderLineData In groupPaymentDocuments
                Dim documentInfo As New PaymentDocumentInfo()
                documentInfo.PaymentDate = paymentDocument.PaymentDate
                documentInfo.PaymentAmount = paymentDocument.Amount
                documentsDictionary(paymentDocument.Id) = documentInfo
            Next
            Dim fileExt = ""
            ' The same id serves as the file name stem and as the identifier handed to the ISO
            ' 20022 generator.
            Dim uniqId As String = GenerateUniqueId(bankAccountCode, currencyName, processingDate)
            ' Only the ISO 20022 file type is handled; any other non-zero type throws and aborts
            ' the whole run.
            If groupPaymentDocuments.FirstOrDefault().PaymentFileType = Constants.Finance.Dimensions.PaymentFileTypeIso20022.Id Then
                fileExt = ".xml"
                paymentFile = CreatePaymentIso20022Order(prefix, uniqId, documentsDictionary)
                defaultPaymentItemStatus = PaymentOrderItemStatus.Processing
            Else 'Dta obsolete
                Throw New LocalizableException("DtaEzagObsolete", "'DTA' and 'EZAG' payment types are obsolete")
            End If

            Dim paymentOrderName = uniqId + fileExt
            ' A group that yields no payments or no XML gets no payment order; the method returns
            ' here, and the other groups continue.
            If paymentFile.NumberOfPayments <= 0 OrElse String.IsNullOrEmpty(paymentFile.Xml) Then Return False
            Dim paymentOrderTotalAmount As Decimal = paymentFile.TotalAmount
            Dim paymentOrderCount As Integer = paymentFile.NumberOfPayments
            Dim isToBeExported As Boolean = False
            ' A file is written only when the group's bank account has no EBICS connector and the
            ' in-process status setting is off. Otherwise the XML is only stored on the payment
            ' order record.
            If Not groupPaymentDocuments.FirstOrDefault().HasEbicsConnector AndAlso Not Constants.Finance.Registry.PaymentOrderStatusInProcessEnabled.Value Then

                ' The save path is Nothing when every selected line had an EBICS connector, so
                ' reaching this guard with it empty is an error.
                If String.IsNullOrEmpty(fileSaveFolderPath) Then
                    Throw New ArgumentException("Empty fileSaveFolderPath passed to CreatePaymentOrderForGroup function for group which need saving")
                End If
                Dim filePath = Path.Combine(fileSaveFolderPath, paymentOrderName)
                ' The path is added before writing, so even a partially written file is deleted on
                ' failure.
                createdFiles.Add(filePath)
                File.WriteAllText(filePath, paymentFile.Xml)
                ' Drives CreatePaymentOrder to stamp the export date on the order.
                isToBeExported = True
            End If
            Dim paymentOrderData = New PaymentOrderData()
            paymentOrderData.FileName = paymentOrderName
            paymentOrderData.BankAccountId = groupPaymentDocuments.FirstOrDefault().BankAccountId
            paymentOrderData.CurrencyId = groupPaymentDocuments.FirstOrDefault().CurrencyId
            paymentOrderData.PaymentDocuments = groupPaymentDocuments
            paymentOrderData.DefaultItemStatus = defaultPaymentItemStatus
            paymentOrderData.PaymentFile = paymentFile
            paymentOrderData.ToBeExported = isToBeExported

            CreatePaymentOrder(dbs, paymentOrderData, sender.Portal)
        End Function

        ''' <summary>
        ''' Uses the creditor data provider for "Purchase" (case-insensitive) and the debtor
        ''' provider for any other prefix. The provider builds the payment instruction that the
        ''' generator turns into XML.
        ''' </summary>
        Private Function CreatePaymentIso20022Order(prefix As String, uniqId As String, documentIds As Dictionary(Of Long, PaymentDocumentInfo)) As PaymentGeneratorResult

            Dim dataProvider As IPaymentDataProvider = Nothing
            If "Purchase".Equals(prefix, StringComparison.InvariantCultureIgnoreCase) Then
                dataProvider = ContainerFactory.GetItem(Of ICreditorPaymentDataProvider)()
            Else
                dataProvider = ContainerFactory.GetItem(Of IDebtorPaymentDataProvider)()
            End If

            Dim paymentInstruction = dataProvider.GetData(uniqId, documentIds)
            ' Single throws unless all instruction lines share exactly one debtor bank account,
            ' which the grouping by bank account is meant to ensure.
            Dim bankAccount As Long = paymentInstruction.Lines.Select(Function(x) x.DebtorBankAccountId).Distinct().Single()
            Dim iso20022SourceBatchBooking As Long = portal.GetSQLValue(
            $"SELECT BankAccount_IsoBatchBooking_Dimension_ID
FROM terpBankAccounts
WHERE BankAccount_ID = {bankAccount}")
            Dim paymentGenerator As IPaymentGenerator = ContainerFactory.GetItem(Of IPaymentGenerator)()
            ' The bank account's batch booking dimension decides whether the generator books
            ' payments individually or collectively; any other value throws.
            If iso20022SourceBatchBooking = Constants.Finance.Dimensions.BatchBookingIndividual.Id Then
                paymentGenerator.SetBatchBooking(False)
            ElseIf iso20022SourceBatchBooking = Constants.Finance.Dimensions.BatchBookingCollective.Id Then
                paymentGenerator.SetBatchBooking(True)
            Else
                Throw New InvalidOperationException($"Unknown bank account batch booking dimension id [{iso20022SourceBatchBooking}]")
            End If
            Dim paymentFile As PaymentGeneratorResult = paymentGenerator.GenerateXml(paymentInstruction)
            Return paymentFile
        End Function

        ''' <summary>
        ''' Builds a name from the current time, the bank account code, the currency and the
        ''' processing month and day, shortened toward 35 characters in up to three steps. With a
        ''' 10-character code and a 3-letter currency, the length is 22 + 10 + 3 = 35 and it is
        ''' kept. A 12-character code gives 37, and removing hyphens brings it to 35; removing
        ''' underscores saves four more.
        ''' </summary>
        Private Function GenerateUniqueId(BankAccountCode As String, CurrencyName As String, ProcessingDate As Date) As String
            Dim uniqID As String = DateTime.Now.ToString("yy-MM-dd_HHmmss") + "_" + BankAccountCode + "_" + CurrencyName + "_" + ProcessingDate.ToString("MMdd")
            If uniqID.Length > 35 Then uniqID = uniqID.Replace("-", "")
            If uniqID.Length > 35 Then uniqID = uniqID.Replace("_", "")
            ' Last fallback drops the bank account code and uses fractional seconds, which the F
            ' format trims of trailing zeros. The resulting length is not checked again.
            If uniqID.Length > 35 Then uniqID = DateTime.Now.ToString("yy-MM-dd_HHmmssFFFFFFF") + "_" + CurrencyName + "_" + ProcessingDate.ToString("MMdd")

            Return uniqID
        End Function


        'Zahlungsbegleitdatei erstellen und kopieren
        Public Sub CreatePaymentOrder(dbs As DBScript, paymentData As PaymentOrderData, portal As Portal)

            Dim paymentOrderDate As Date = Date.Today


            Dim paymentOrder As BusinessItem = portal.CreateItem(paymentOrderGuid, False)
            ' Released by default, or in process when the registry flag is on; the same flag
            ' stopped the file from being written in CreatePaymentOrderForGroup.
            Dim paymentOrderStatusDimensionId As Long = Constants.Purchase.Dimensions.DocumentStatusReleased.Id
            If Nortavex.Business.Constants.Finance.Registry.PaymentOrderStatusInProcessEnabled.Value = True Then
                paymentOrderStatusDimensionId = Constants.Purchase.Dimensions.DocumentStatusInProcess.Id
            End If
            paymentOrder.Properties("PaymentOrder_Status_Dimension_ID").Value = paymentOrderStatusDimensionId
            paymentOrder.Properties("PaymentOrder_PaymentFile_Type_Dimension_ID").Value = paymentData.PaymentDocuments.FirstOrDefault().PaymentFileType
            paymentOrder.Properties("PaymentOrder_Name").Value = paymentData.FileName
            paymentOrder.Properties("PaymentOrder_Date").Value = paymentOrderDate
            If paymentData.ToBeExported Then paymentOrder.Properties("PaymentOrder_DateExport").Value = paymentOrderDate
            paymentOrder.Properties("PaymentOrder_ExportCount").Value = paymentData.PaymentFile.NumberOfPayments
            paymentOrder.Properties("PaymentOrder_FileName").Value = paymentData.FileName
            paymentOrder.Properties("PaymentOrder_File").Value = paymentData.PaymentFile.Xml
            paymentOrder.Properties("PaymentOrder_Amount").Value = paymentData.PaymentFile.TotalAmount
            paymentOrder.Properties("PaymentOrder_BankAccount_ID").Value = paymentData.BankAccountId
            paymentOrder.SaveAndCloseToDBScript(dbs, False)

            'Status der Rechnung erfassen
            Dim resolveItemId As Object = New ResolveID(paymentOrder.UniqueId)

            For Each document As PaymentOrderLineData In paymentData.PaymentDocuments
                Dim paymentOrderDateExportPayments As Date = document.PaymentDate
                Dim cashDiscount As Decimal = document.DiscountAmount


                Dim invoiceItem As BusinessItem
                Try

                    ' The Finally below closes the document if SaveAndCloseToDBScript was not
                    ' reached, for example when setting a property throws.
                    invoiceItem = portal.OpenItem(document.Id, BusinessItem.OpenStyle.Normal, Nothing)

                    'Rechnung in Status aendern   
                    invoiceItem.Properties(prefix & "Document_PaymentOrder_ID").ManagedValue = resolveItemId

                    ' Setting the order link, the paid flag and the status here matches the checks
                    ' in CreatePaymentOrderLineData, so the document cannot be selected again.
                    invoiceItem.Properties(prefix & "Document_Paid").ManagedValue = True
                    invoiceItem.Properties(paymentStatusPropertyName).ManagedValue = Constants.Purchase.Dimensions.InvoiceStatusInPaymentOrder.Id
                    ' Cash discount is recorded only when it is non-zero and the caller pays
                    ' exactly the original invoice amount. It is converted to base currency with
                    ' the document's company and date and posted to the company's cash discount
                    ' account.
                    If Not cashDiscount = 0 AndAlso document.Amount = document.OriginalInvoiceAmount Then
                        invoiceItem.Properties(prefix & "Document_CashDiscount").ManagedValue = cashDiscount
                        invoiceItem.Properties(prefix & "Document_CashDiscountBC").ManagedValue = CurrencyCalculatorFactory.Instance.Change(cashDiscount, paymentData.CurrencyId,
                                                                                                                                  CurrencyCalculatorFactory.Instance.BaseCurrency.Id, CLng(invoiceItem.Properties(prefix + "Document_Company_ID").Value), CDate(invoiceItem.Properties(prefix + "Document_Date").Value))
                        invoiceItem.Properties(prefix & "Document_CashDiscount_FinancialAccount_ID").ManagedValue = portal.Cache.GetItemID(CLng(invoiceItem.Properties(prefix + "Document_Company_ID").Value), "[{Company_Purchase_CashDiscount_FinancialAccount_ID}]")
                    End If

                    invoiceItem.SaveAndCloseToDBScript(dbs, False)
                Finally
                    If invoiceItem IsNot Nothing AndAlso Not invoiceItem.IsClosed Then invoiceItem.Close()
                End Try

                'Mit Dokumente verknuepfte Zahlungsbegleitdatei-Items erstellen
                Dim dokumentItem As BusinessItem = portal.CreateItem(paymentOrderItemGuid, False)

                dokumentItem.Properties(prefix + "PaymentOrderItem_PaymentOrder_ID").Value = resolveItemId
                dokumentItem.Properties(prefix + "PaymentOrderItem_" + prefix + "Document_ID").Value = document.Id
                ' Each item takes the order's default status, uses the document's payment date for
                ' both instruction and payment date, and stores a currency rate of 0.
                dokumentItem.Properties(prefix + "PaymentOrderItem_Status").Value = paymentData.DefaultItemStatus
                dokumentItem.Properties(prefix + "PaymentOrderItem_InstructionDate").Value = paymentOrderDateExportPayments
                dokumentItem.Properties(prefix + "PaymentOrderItem_PaymentDate").Value = paymentOrderDateExportPayments
                dokumentItem.Properties(prefix + "PaymentOrderItem_Amount").Value = document.Amount
                dokumentItem.Properties(prefix + "PaymentOrderItem_CurrencyRate").Value = 0
                dokumentItem.SaveAndCloseToDBScript(dbs, False)
            Next

        End Sub

        ''' <summary>
        ''' Greedy grouping: each document joins the first existing group whose first member
        ''' matches, otherwise it starts a new group. ISO 20022 lines match on bank account and
        ''' currency; other types must also share the payment date. For example, A(bank 1, EUR),
        ''' B(bank 1, CHF), C(bank 1, EUR) give groups [A, C] and [B]. Lines with file type 0 are
        ''' left out.
        ''' </summary>
        Protected Function GetPaymentOrderDocumentsGrouped(PaymentDocuments As Dictionary(Of Long, PaymentOrderLineData)) As List(Of List(Of Long))
            Dim groups As List(Of List(Of Long)) = New List(Of List(Of Long))

            For Each order As KeyValuePair(Of Long, PaymentOrderLineData) In PaymentDocuments
                If order.Value.PaymentFileType = 0 Then Continue For
                Dim added As Boolean = False
                For Each group As List(Of Long) In groups
                    ' Once a document is added, the remaining groups are still iterated but no
                    ' longer compared.
                    If Not added Then
                        If order.Value.PaymentFileType = Constants.Finance.Dimensions.PaymentFileTypeIso20022.Id Then
                            added = order.Value.BankAccountId = PaymentDocuments(group.FirstOrDefault()).BankAccountId AndAlso order.Value.CurrencyId = PaymentDocuments(group.FirstOrDefault()).CurrencyId
                        Else
                            added = order.Value.BankAccountId = PaymentDocuments(group.FirstOrDefault()).BankAccountId AndAlso order.Value.CurrencyId = PaymentDocuments(group.FirstOrDefault()).CurrencyId AndAlso order.Value.PaymentDate = PaymentDocuments(group.FirstOrDefault()).PaymentDate
                        End If

                        If added Then group.Add(order.Value.Id)
                    End If
                Next
                If Not added Then
                    Dim newGroup As List(Of Long) = New List(Of Long)()
                    newGroup.Add(order.Value.Id)
                    groups.Add(newGroup)
                End If
            Next

            Return groups
        End Function


        Private Function CalculateDiscountForDocument(documentId As Long, prefix As String, paymentDate As Date, portal As Portal) As AmountWithDiscount
            Dim sqlQuery As String = "SELECT PaymentCondition_DiscountDays, " & prefix & "Document_BOID, " & prefix & "Document_AmountTotal, " & prefix & "Document_Date, Currency_" & prefix & "Mod
                FROM terp" & prefix & "Documents 
                INNER JOIN terpCurrencies ON " & prefix & "Document_Currency_ID=Currency_ID 
                INNER JOIN terpPaymentConditions On PaymentCondition_ID = " & prefix & "Document_PaymentCondition_ID
                WHERE " & prefix & "Document_ID = " & documentId

            Dim t As Table = portal.GetTable(sqlQuery)
            Return CalculateDiscountForDocument(documentId, prefix, paymentDate, portal)
        End Function

        ''' <summary>
        ''' The discount date is the invoice date plus the discount days when the days are positive,
        ''' otherwise Date.MinValue. For example, 10 discount days give a date 10 days after the
        ''' invoice. The total, percent and currency modifier are passed with that date to
        ''' PaymentOrderLineDiscountData, which computes the amount and discount for the given
        ''' payment date.
        ''' </summary>
        Private Function CalculateDiscountForDocument(documentId As Long, prefix As String, paymentDate As Date, t As Table, rowIndex As Integer) As AmountWithDiscount
            Dim discountDays As Integer = CInt(t.GetValue(rowIndex, "PaymentCondition_DiscountDays"))
            Dim invoiceDate As Date = CDate(t.GetValue(rowIndex, prefix & "Document_Date"))
            Dim originalDiscountDate As Date = Date.MinValue
            If discountDays > 0 Then
                originalDiscountDate = invoiceDate.AddDays(discountDays)
            End If
            Dim documentBoId As Long = CLng(t.GetValue(rowIndex, prefix & "Document_BOID"))
            Dim originalDocumentAmount As Decimal = CDec(t.GetValue(rowIndex, prefix & "Document_AmountTotal"))
            Dim discountPercent As Decimal = CDec(t.GetValue(rowIndex, "PaymentCondition_DiscountPercent"))
            Dim invoiceCurrencyFactor As Decimal = CDec(t.GetValue(rowIndex, "Currency_" & prefix & "Mod"))
            Dim discountData As PaymentProposalBase.PaymentOrderLineDiscountData = New PaymentProposalBase.PaymentOrderLineDiscountData(documentId, documentBoId, originalDocumentAmount, discountPercent, originalDiscountDate, invoiceCurrencyFactor)
            Dim amountWithDiscount As AmountWithDiscount = discountData.CalculateDiscount(paymentDate)
            Return amountWithDiscount
        End Function

    End Class


End Namespace
