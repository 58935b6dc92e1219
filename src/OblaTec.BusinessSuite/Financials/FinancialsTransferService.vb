' Posts sales documents, purchase documents and expense reports to the general ledger as
' collective financial documents with accounting entries. Transfer first saves one
' financial-transfer record and then routes the requested ids by business-object group to three
' category methods. Each category loads its rows with a SQL query and builds one DB script per
' source document or expense report. The script locks the source, checks that it can still be
' transferred, writes the transfer id back to it, adds the entries and commits. While the entries
' are built, the shared helpers keep signed base-currency and company-currency running sums
' (sumBC, sumCC), passed ByRef, and the rounding helper created in the constructor consumes them.
' The per-category counts are added up into one result.
Imports OblaTec.BW2Artikeldaten
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports OblaTec.BW2Global.Constants
Imports OblaTec.BW2Global.Tools
Imports Nortavex.Business
Imports Nortavex.Business.Finance.Transfer
Imports Nortavex.Diagnostics
Imports Nortavex.Diagnostics.Extensions
Imports Nortavex.Utils
Imports W = Nortavex.Business
Imports WC = Nortavex.Business.Constants
Imports WT = OblaTec.BW2Global.Tools
Imports Nortavex.Business.Finance

Namespace Financials
Public Class FinancialsTransferService
    Implements IGeneralLedgerTransferService


    ''' <summary>
    ''' Warnings about row-count mismatches and errors for single failed documents go to this
    ''' source; a failure is logged and counted, and the loop goes on with the next row.
    ''' </summary>
    Private Shared ReadOnly ts As System.Diagnostics.TraceSource = New System.Diagnostics.TraceSource("Business.Financials.GeneralLedger")

    ''' <summary>
    ''' Read-only auto-property; the constructor assigns its backing field _Portal directly because
    ''' the property has no setter.
    ''' </summary>
    Private ReadOnly Property Portal As BW2Browser.Portal

    ''' <summary>
    ''' Used only for CreateRoundingEntries. It must be called after every entry of a collective
    ''' document has been added, because it works on the finished sumBC/sumCC totals of that
    ''' document.
    ''' </summary>
    Private createRoundingEntriesHelper As FinancialsBase

    ''' <summary>
    ''' The portal is used at once to create the rounding helper, so it must already be usable when
    ''' the service is constructed.
    ''' </summary>
    Public Sub New(portal As BW2Browser.Portal)
        _Portal = portal
        createRoundingEntriesHelper = CType(Portal.CreateItem(WC.Finance.Objects.FinancialTransferWizard.Guid), FinancialsBase)
    End Sub

    ''' <summary>
    ''' Resolves a translation key to a caption. The document text takes only the first letter of
    ''' several captions, and the rounding entries use whole captions as their text.
    ''' </summary>
    Private Function GetCaptionByKey(key As String) As String
        Return Portal.Application.StartItem.GetCaptionByKey(key)
    End Function

    ''' <summary>
    ''' Expands the [{...}] placeholders (SQLTemplate fragments, group member lists) in a query.
    ''' Every query that contains such placeholders must pass through here before Portal.GetTable
    ''' runs it.
    ''' </summary>
    Private Function ReplaceSQL(s As String) As String
        Return Portal.Application.StartItem.ReplaceSQL(s)
    End Function


#Region "Documents"

    ''' <summary>
    ''' Throws when no document ids are given. Otherwise the transfer record is saved first, so that
    ''' its Id exists for every entry and source-document update. Each id is then routed by its BOID
    ''' to the debtor, creditor or expense-report path, and an id that matches none of these is
    ''' ignored. Example: 3 debtor documents with 1 failure plus 2 creditor documents give
    ''' TotalCount 5, TransferredCount 4 and FailedCount 1.
    ''' </summary>
    Public Function Transfer(parameters As GeneralLedgerTransferParameters, progressChangedHandler As Action(Of Nortavex.ProgressEventArgs), cancellationToken As Threading.CancellationToken) As GeneralLedgerTransferResults Implements IGeneralLedgerTransferService.Transfer

        If Not parameters.DocumentIds.Any() Then
            Throw New ArgumentException("Transfer should include at least one document")
        End If


        ' The transfer record is saved even if every document later fails or the cancellation is
        ' already requested. Its debtor and creditor flags come from the parameters and are not
        ' derived from the ids.
        Dim transferBi As BusinessItem = CreateTransferItem(parameters.TransferDate, parameters.IncludesDebtorDocuments, parameters.IncludesCreditorDocuments)
        transferBi.SaveAndClose()


        Dim totalCount As Integer = 0
        Dim transferredCount As Integer = 0
        Dim failedCount As Integer = 0
        Dim result As GeneralLedgerTransferResults

        ' Group membership of the BOID selects debtor documents. The category method reloads them
        ' from the database, so an id that is not transferable drops out there.
        result = TransferDebtorDocuments(parameters.DocumentIds.Where(Function(x) WC.Finance.Groups.DebtorDocumentsForGeneralLedgerTransfer.IsMember(x.Boid)).ToList(), transferBi.Id, progressChangedHandler, cancellationToken)
        totalCount += result.TotalCount
        transferredCount += result.TransferredCount
        failedCount += result.FailedCount

        result = TransferCreditorDocuments(parameters.DocumentIds.Where(Function(x) WC.Finance.Groups.CreditorDocumentsForGeneralLedgerTransfer.IsMember(x.Boid)).ToList(), transferBi.Id, progressChangedHandler, cancellationToken)
        totalCount += result.TotalCount
        transferredCount += result.TransferredCount
        failedCount += result.FailedCount

        ' Expense reports are matched by exact BOID equality rather than by a group. Their counts
        ' are numbers of expenses, not numbers of reports.
        result = TranferExpenseReports(parameters.DocumentIds.Where(Function(x) WC.CustomerServices.Objects.ExpenseReport.Id = x.Boid).ToList(), transferBi.Id, progressChangedHandler, cancellationToken)
        totalCount += result.TotalCount
        transferredCount += result.TransferredCount
        failedCount += result.FailedCount

        ' A fresh result is built from the three accumulated counters, because each category
        ' returned its own independent totals.
        result = New GeneralLedgerTransferResults(totalCount)
        result.IncrementTransferredCountBy(transferredCount)
        result.IncrementFailedCountBy(failedCount)

        Return result
    End Function

    ''' <summary>
    ''' The item is only filled here. The caller must save it before its Id is valid, and
    ''' TransferDocuments rejects an Id of 0.
    ''' </summary>
    Private Function CreateTransferItem(transferDate As Date, hasDebtorDocuments As Boolean, hasCreditorDocuments As Boolean) As BusinessItem
        Dim bi = Portal.CreateItem(WC.Finance.Objects.FinancialTransfer.Guid)


        bi.Properties("FinancialTransfer_Date").Value = transferDate
        bi.Properties("FinancialTransfer_Debtors").Value = hasDebtorDocuments
        bi.Properties("FinancialTransfer_Creditors").Value = hasCreditorDocuments

        Return bi
    End Function


#Region "DebtorDocuments"

    ''' <summary>
    ''' Returns an empty result when cancellation is already requested or when no ids are given.
    ''' Otherwise it loads the transferable sales documents within the transfer period whose company
    ''' has both rounding accounts set, then hands the table to TransferDocuments.
    ''' </summary>
    Private Function TransferDebtorDocuments(uniqueIds As IEnumerable(Of Nortavex.ObjectModel.ItemUniqueId), transferId As Long, progressChangedHandler As Action(Of Nortavex.ProgressEventArgs), cancellationToken As Threading.CancellationToken) As GeneralLedgerTransferResults
        If cancellationToken.IsCancellationRequested Then
            Return New GeneralLedgerTransferResults(0)
        End If

        If Not uniqueIds.Any() Then
            Return New GeneralLedgerTransferResults(0)
        End If

        ' The ids are Long values, so String.Join produces a plain numeric IN list, for example
        ' "12,15,40".
        Dim dids = uniqueIds.Select(Function(x) x.Id).ToList()

        ' RelevantDate is aliased to the document date so that TransferDocument can read the
        ' collective-document date under one column name in both modes. The ORDER BY puts the rows
        ' in date order, and the progress messages follow that order.
        Dim sql = $"SELECT RelevantDate = SalesDocument_Date
, terpSalesDocuments.*, terpCompanies.*, terpSalesDocumentsItems.*, Account_LastName
FROM terpSalesDocuments
LEFT JOIN terpSalesDocumentsItems ON SalesDocumentItem_ID=SalesDocument_ID
JOIN terpCompanies ON SalesDocument_Company_ID = Company_ID
LEFT JOIN terpAccounts ON SalesDocument_Account_ID = Account_ID
WHERE [{{SQLTemplate.SalesDocuments.WhereTransferable}}]
AND [{{SQLTemplate.SalesDocuments.WhereInTransferPeriod}}]
AND Company_TaxRoundingDiff_FinancialAccount_ID IS NOT NULL AND Company_CurrencyRoundingDiff_FinancialAccount_ID IS NOT NULL
AND SalesDocument_ID IN ({String.Join(",", dids)})
ORDER BY SalesDocument_Date, SalesDocument_BOID, SalesDocument_Number"
        sql = ReplaceSQL(sql)

        Dim t = Portal.GetTable(sql)

        ' A mismatch is only logged. Documents filtered out by the query are counted neither as
        ' transferred nor as failed, because the totals come from t.RowCount. Example: 5 ids and 4
        ' loaded rows give a TotalCount of 4.
        If t.RowCount <> uniqueIds.Count Then
            ts.Warning1($"Debtor documents transfer expected to process [{uniqueIds.Count}] documents but loaded [{t.RowCount}]")
        End If

        Return TransferDocuments(t, FinancialsTransferType.DebtorDocument, transferId, progressChangedHandler, cancellationToken)
    End Function

#End Region

#Region "CreditorDocuments"

    ''' <summary>
    ''' Mirrors TransferDebtorDocuments for purchase documents. It uses the purchase templates and
    ''' columns, requires the same two company rounding accounts and uses transfer type
    ''' CreditorDocument.
    ''' </summary>
    Private Function TransferCreditorDocuments(uniqueIds As IEnumerable(Of Nortavex.ObjectModel.ItemUniqueId), transferId As Long, progressChangedHandler As Action(Of Nortavex.ProgressEventArgs), cancellationToken As Threading.CancellationToken) As GeneralLedgerTransferResults
        If cancellationToken.IsCancellationRequested Then
            Return New GeneralLedgerTransferResults(0)
        End If

        If Not uniqueIds.Any() Then
            Return New GeneralLedgerTransferResults(0)
        End If

        Dim dids = uniqueIds.Select(Function(x) x.Id).ToList()

        Dim sql = $"SELECT RelevantDate = PurchaseDocument_Date
  , terpPurchaseDocuments.*, terpCompanies.*, terpPurchaseDocumentsItems.*, Account_LastName
FROM terpPurchaseDocuments
LEFT JOIN terpPurchaseDocumentsItems ON PurchaseDocumentItem_ID = PurchaseDocument_ID
JOIN terpCompanies ON PurchaseDocument_Company_ID = Company_ID
LEFT JOIN terpAccounts ON PurchaseDocument_Account_ID = Account_ID
WHERE [{{SQLTemplate.PurchaseDocuments.WhereTransferable}}]
AND [{{SQLTemplate.PurchaseDocuments.WhereInTransferPeriod}}]
AND Company_TaxRoundingDiff_FinancialAccount_ID IS NOT NULL AND Company_CurrencyRoundingDiff_FinancialAccount_ID IS NOT NULL
AND PurchaseDocument_ID IN ({String.Join(",", dids)})
ORDER BY PurchaseDocument_Date, PurchaseDocument_BOID, PurchaseDocument_Number"
        sql = ReplaceSQL(sql)

        Dim t = Portal.GetTable(sql)

        If t.RowCount <> uniqueIds.Count Then
            ts.Warning1($"Creditor documents transfer expected to process [{uniqueIds.Count}] documents but loaded [{t.RowCount}]")
        End If

        Return TransferDocuments(t, FinancialsTransferType.CreditorDocument, transferId, progressChangedHandler, cancellationToken)
    End Function

#End Region

#Region "TransferDocuments"

    ''' <summary>
    ''' Each row gets its own DB script and transaction, so a failing document never rolls back the
    ''' others. Phase one builds the script through TransferDocument, and any exception there counts
    ''' as a failure. Phase two runs the script, and a database failure is classified by the mark
    ''' that was active when it occurred. Cancellation is honoured between rows only.
    ''' </summary>
    Private Function TransferDocuments(t As Table, transferType As FinancialsTransferType, transferId As Long, progressChangedHandler As Action(Of Nortavex.ProgressEventArgs), cancellationToken As Threading.CancellationToken) As GeneralLedgerTransferResults
        ' Throws ArgumentException when no saved transfer id is given, since every source-document
        ' update and collective document refers to it.
        If transferId = 0 Then
            Throw New ArgumentException("transferId")
        End If
        ' When the query loads no rows, there is nothing to transfer and an empty result is returned.
        If t.RowCount = 0 Then
            Return New GeneralLedgerTransferResults(0)
        End If

        ' The total is the number of loaded rows; TransferredCount and FailedCount grow from it
        ' one by one.
        Dim result As New GeneralLedgerTransferResults(t.RowCount)
        ' This prefix builds the column names, for example "Sales" & "Document_Date" gives
        ' "SalesDocument_Date".
        Dim modeString = If(transferType = FinancialsTransferType.DebtorDocument, "Sales", "Purchase")

        For i = 0 To t.RowCount - 1
            ' When TransferDocument throws, the script is disposed without Execute, so none of its
            ' queued statements, including the lock, ever run.
            Using dbs = Me.Portal.CreateDBScript()
                dbs.AddBeginTransaction()
                dbs.AddCommitAllTransactionsOnExecute()
                Dim transferred = False
                Try
                    If progressChangedHandler IsNot Nothing Then
                        ' The first argument is the 1-based row position. For the third of 10 rows
                        ' it reports (3, 10), with the current transferred and failed counts in
                        ' the text.
                        progressChangedHandler.Invoke(New Nortavex.ProgressEventArgs(i + 1, result.TotalCount, $"Transferring {t.GetValueAsDateTime(i, modeString & "Document_Date"):d} {result.TransferredCount} / {result.TotalCount}. Failed: {result.FailedCount}"))
                    End If
                    TransferDocument(t, transferId, transferType, i, dbs)
                    transferred = True
                Catch ex As Exception
                    result.IncrementFailedCount()
                    ts.Error1(ex, $"Financial Transfer failed for document: {t.GetValueAsString(i, modeString & "Document_Number")}")
                End Try
                If transferred Then
                    Try
                        ' Runs all queued statements in one committed transaction; only then is
                        ' the document counted as transferred.
                        dbs.Execute()
                        result.IncrementTransferredCount()
                    Catch ex As PelriVexException
                        ' The mark holds the text of the last AddMark before the failing
                        ' statement: "CHECK", "LOCK" plus the document number, or the empty string
                        ' for everything after the check.
                        Dim markText As String = CStr(ex.Mark)
                        Select Case markText
                            ' The check query returned no row, meaning the document is no longer
                            ' transferable, for example because another run has already set its
                            ' transfer id.
                            Case "CHECK"
                                result.IncrementFailedCount()
                                ts.Error1(ex, "Financial Transfer failed for a document because of a not yet transferred check constraint")
                            Case Else
                                ' Substring(4) strips the "LOCK" prefix to log the document
                                ' number, for example "LOCKRE 1001" gives "RE 1001".
                                If markText.StartsWith("LOCK") Then
                                    result.IncrementFailedCount()
                                    ts.Error1(ex, "Financial Transfer failed for locked document: " & markText.Substring(4))
                                Else
                                    ' Any other mark ends the whole transfer instead of counting a
                                    ' failure. A mark that is a translation key is rethrown as
                                    ' BW2CancelledException carrying the caption, the
                                    ' business-object caption and the number. Every other mark,
                                    ' including the empty one, rethrows the original exception,
                                    ' and the remaining rows are left unprocessed.
                                    If Not String.IsNullOrEmpty(markText) Then
                                        If Portal.Translation.ContainsTranslation(markText) Then
                                            Dim s As String = GetCaptionByKey(markText)
                                            Dim documentNumber As String = CStr(t.GetValue(i, modeString & "Document_Number"))
                                            Dim bo As Long = CLng(t.GetValue(i, modeString & "Document_BOID"))
                                            s &= " (" & Portal.ConfigurationInfo.BusinessObjectInfos(bo).CurrentCaption & " " & documentNumber & ")"
                                            Throw New BW2CancelledException(s, Nothing)
                                        End If
                                    End If
                                    Throw
                                End If
                        End Select
                    End Try
                End If
            End Using
            ' Checked after the current document has finished, so a document is never left
            ' half-built.
            If cancellationToken.IsCancellationRequested Then
                Exit For
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Queues the full posting for row i into dbs; nothing runs until TransferDocuments executes
    ''' the script. The order is: lock, check, set the transfer id, save the collective document,
    ''' then the main entry, then one counter entry or one entry per item line, then the rounding
    ''' entries, the rounding helper, the close of the collective document and the unlock. The check
    ''' must stay ahead of the UPDATE, because the update itself makes the check fail on a second
    ''' run.
    ''' </summary>
    Private Sub TransferDocument(t As Table, transferId As Long, transferType As FinancialsTransferType, i As Integer, dbs As DBScript)
        Dim dtItems As Table
        ' Index 0 is credit and index 1 is debit. BuchungSideIndex maps a non-negative sign to 0
        ' and a negative sign to 1.
        Dim itemBOIDs = New Long() {WC.Finance.Dimensions.AccountingSideCredit.Id, WC.Finance.Dimensions.AccountingSideDebit.Id}

        Dim modeString As String = Nothing
        ' multi is the direction of the document: +1 for sales and -1 for purchase. It is flipped
        ' later for document types in the positive-balance group.
        Dim multi As Decimal = 1
        Dim groupName As String = Nothing
        Dim mainItemGroupName As String = Nothing
        If transferType = FinancialsTransferType.DebtorDocument Then
            modeString = "Sales"
            multi = 1
            groupName = WC.Sales.Groups.DebtorPositiveBalance.Guid
            mainItemGroupName = WC.Sales.Groups.AccountingRelevantLines.Guid
        ElseIf transferType = FinancialsTransferType.CreditorDocument Then
            modeString = "Purchase"
            multi = -1

            groupName = WC.Purchase.Groups.CreditorPositiveBalance.Guid
            mainItemGroupName = WC.Purchase.Groups.AccountingRelevantLines.Guid
        Else
            Throw New ArgumentException("transferType")
        End If

        ' A deleted document throws before anything is queued, so TransferDocuments counts it as
        ' failed.
        Dim editStatus = t.GetValueAsInt64(i, modeString + "Document_Edit_Status_Dimension_ID")
        If editStatus = WC.Sales.Dimensions.EditStatusDeleted.Id Then
            Throw New InvalidOperationException("Transfer of deleted documents is not supported")
        End If

        Dim documentId As Long = CLng(t.GetValue(i, modeString + "Document_ID"))
        Dim documentBoid As Long = CLng(t.GetValue(i, modeString + "Document_BOID"))
        ' A non-zero value means the joined item row carries its own financial account, which
        ' selects the single counter-entry path. Zero selects one entry per loaded item line.
        Dim itemFAC_ID As Long = CLng(t.GetValue(i, modeString + "DocumentItem_FinancialAccount_ID"))

        ' These running totals collect the signed BC and CC amounts of every entry of this
        ' collective document for CreateRoundingEntries.
        Dim sumBC As Decimal = 0
        Dim sumCC As Decimal = 0
        ' Holds the company currency, not the document currency. It is compared against the bank
        ' account's currency further down and passed as the first argument of
        ' CreateRoundingEntries.
        Dim documentCurrencyID As Long = CLng(t.GetValue(i, modeString + "Document_CC_Currency_ID"))


        Dim bookType As BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(documentBoid)


        'Sperren für nebenläufigen Vorgang
        dbs.AddMark("LOCK" + CStr(t.GetValue(i, modeString + "Document_Number")))
        ' The lock follows its mark so that a lock failure during Execute reports "LOCK" plus the
        ' number.
        dbs.AddLockItem(documentId, documentBoid)

        'Check auf sichere Zuordnung
        dbs.AddMark("CHECK")
        ' The query returns a row only while the document has no transfer id, or is deleted and
        ' has no delete-transfer id. Otherwise AddCheck(NonEmpty) fails under the "CHECK" mark.
        dbs.AddCheck(BW2Global.CheckType.NonEmpty, "SELECT " + modeString + "Document_ID FROM " + "terp" + modeString + "Documents WHERE (" + modeString + "Document_FinancialTransfer_ID IS NULL OR (" + modeString + "Document_Edit_Status_Dimension_ID=" & WC.Sales.Dimensions.EditStatusDeleted.Id & " AND " + modeString + "Document_Delete_FinancialTransfer_ID IS NULL)) AND " + modeString + "Document_ID=" + CStr(documentId))

        'Einlesen der weiteren Werte des Dokuments folgt
        dbs.AddMark("")

        'Update the source document to prevent a repeated transfer
        dbs.AddSQL("UPDATE " + "terp" + modeString + "Documents SET " + modeString + "Document_FinancialTransfer_ID=" + CStr(transferId) + " WHERE " + modeString + "Document_ID=" + CStr(documentId))


        'create collective document as BI
        Dim doc As BusinessItem = Portal.CreateItem(WC.Finance.Objects.CollectiveDocument.Guid, False)
        ' RelevantDate is the document date aliased in the loading query, and it becomes the date
        ' of the collective document.
        Dim dt As Date = CDate(t.GetValue(i, "RelevantDate"))
        doc.Properties("FinancialDocument_Company_ID").Value = CLng(t.GetValue(i, modeString & "Document_Company_ID"))
        doc.Properties("FinancialDocument_CompanySite_ID").Value = CLng(t.GetValue(i, modeString & "Document_CompanySite_ID"))
        ' Collective documents are created already released.
        doc.Properties("FinancialDocument_Status_Dimension_ID").Value = WC.Finance.Dimensions.FinancialDocumentStatusReleased.Id
        Dim docTypeId As Long = 0
        ' Only one of these two branches can hold, because modeString is "Sales" or "Purchase" at
        ' this point.
        If modeString = "Sales" Then docTypeId = WC.Finance.Dimensions.FinancialDocumentTypeDebtorTransfer.Id
        If modeString = "Purchase" Then docTypeId = WC.Finance.Dimensions.FinancialDocumentTypeCreditorTransfer.Id
        doc.Properties("FinancialDocument_Type_Dimension_ID").Value = docTypeId

        Dim subject As String = CStr(t.GetValue(i, modeString + "Document_Subject"))
        Dim text As String = ""

        ' Positionsliste baut sich mit Gläubiger/Schuldner, Rechnungsnummer, Bemerkung wie folgt auf:
        ' Zum Beispiel:  V, PR 112, Material Xyz   oder    K, RE 1001, Kabel Xyz
        '        Aus               V                               K                            |-Bemerkung wird entfernt
        '        Nummer             PR                          RE                            |-Rechnungsnumer wird getrennt, falls exist
        '        Nummern (RE...)  Truncate(65)
        If modeString = "Sales" Then
            ' The first letter of the captions starts the abbreviation, for example debtor plus
            ' invoice. An empty caption makes Substring throw, and the document is then counted as
            ' failed.
            text = text + GetCaptionByKey("Debtors").Substring(0, 1)
        ElseIf modeString = "Purchase" Then
            text = text + GetCaptionByKey("Creditors").Substring(0, 1)
        End If

        Dim isDiffTax As Boolean = False
        Dim isNegTax As Boolean = False
        Dim isCostAllocation As Boolean = False

        ' The first matching branch wins. Besides the letter, the branches set isDiffTax, isNegTax
        ' or isCostAllocation, and these decide later how the counter entry treats tax.
        If Portal.IsBOIDInGroup(documentBoid, "66290d02-35d2-44c4-b41b-4be250008eb1") OrElse Portal.IsBOIDInGroup(documentBoid, "0c3e8197-97e8-4700-8c40-8b5be4c422b4") Then 'Invoice, PurchaseConditionNote
            text = text & GetCaptionByKey("Invoices").Substring(0, 1)
        ElseIf Portal.IsBOIDInGroup(documentBoid, "ffa3593f-786b-4ce1-b6c9-b35df0af9653") OrElse Portal.IsBOIDInGroup(documentBoid, "fef7821e-fce7-42d8-a06f-9e54c2b8ab77") _
            OrElse Portal.IsBOIDInGroup(documentBoid, "9e255660-4695-4645-9fbe-d665e108147b") OrElse Portal.IsBOIDInGroup(documentBoid, "80360645-7da2-4f5e-8d9e-f21996f201bc") Then ' Cash, PaymentReversal, DirectDebitPayment, Payment
            text = text & GetCaptionByKey("Payments").Substring(0, 1)
            ' For sales payments the subject is left out of the collective-document text.
            If modeString = "Sales" Then subject = ""  'die Betreffzeile wird ignoriert
        ElseIf Portal.IsBOIDInGroup(documentBoid, "a5fe8d04-a93c-4a2b-af6f-09c2bb2d8104") OrElse bookType.GUID = "2b758ce3-0d4c-4a32-8fd6-6dd3b59a82a5" Then ' CreditNote, PurchaseAdvanceInvoice.PurchaseCreditNote 
            text = text & GetCaptionByKey("CreditNotes").Substring(0, 1)
        ElseIf bookType.GUID = "e6084b26-53e8-4e2e-a647-09248e33efd7" OrElse bookType.GUID = "02348ca3-ce9f-4dd7-ad29-d7a6ef8ef1ed" Then ' sammelt Differenzsteuer 
            isDiffTax = True
            text = text & GetCaptionByKey("Miscellaneous").Substring(0, 1)
        ElseIf bookType.GUID = "3a92e134-a980-4138-86fb-14b6e40e34d2" OrElse bookType.GUID = "be0ba97d-9a0e-4239-9e13-3af9876bc439" Then ' sammelt Gutschrift
            isNegTax = True
            text = text & GetCaptionByKey("Miscellaneous").Substring(0, 1)
        ElseIf bookType.GUID = "39a77239-58ba-4f2e-938b-7bedee2f7440" Then
            isCostAllocation = True
            text = text & GetCaptionByKey("Miscellaneous").Substring(0, 1)
        Else
            text = text & GetCaptionByKey("Miscellaneous").Substring(0, 1)
        End If
        ' The separator is added only when a subject remains, so an empty subject leaves no
        ' trailing comma.
        If subject <> "" Then
            subject = ", " & subject
        End If
        ' Example: an account named North, the letters "DI", document number "1001" and subject
        ' "Cable" give "North, DI 1001, Cable".
        doc.Properties("FinancialDocument_Text").Value = CStr(t.GetValue(i, "Account_LastName")) & ", " + text & " " & CStr(t.GetValue(i, modeString & "Document_Number")) & subject
        doc.Properties("FinancialDocument_Remarks").Value = TextConverter.TrimCRLFs(CStr(t.GetValue(i, modeString + "Document_Remarks")))
        doc.Properties("FinancialDocument_" + modeString + "Document_ID").Value = documentId
        doc.Properties("FinancialDocument_FinancialTransfer_ID").Value = transferId    ' Doppelrelation zum FinancialTransfer als Nachschlagerelation
        doc.Properties("FinancialDocument_Date").Value = dt
        ' The collective document is saved but kept open so that entries can be created under it.
        ' It is closed only after all entries have been added.
        doc.SaveToDBScript(dbs)


        ' create accounting entry for sales of service
        ' <50000 Verkauf von Produkten 7,00%
        ' 10000 Forderungen aus Lieferungen und Leistungen
        ' item as BI
        If itemFAC_ID = 0 Then
            Dim sqlDt = "SELECT * FROM terp" + modeString + "DocumentsItems WHERE " + modeString + "DocumentItem_" + modeString + "Document_ID=" + CStr(documentId) _
                & " AND " + modeString + $"DocumentItem_BaseItem_{modeString}DocumentItem_ID IS NULL" & $" AND {modeString}DocumentItem_BOID IN ([{{GetBusinessObjectGroupMemberIDs({mainItemGroupName})}}])"
            sqlDt = ReplaceSQL(sqlDt)
            dtItems = Portal.GetTableNoCacheUpdate(sqlDt)
        End If

        ' Example: a sales document whose type is in the debtor positive-balance group turns multi
        ' from +1 to -1, which swaps the sides of every entry below.
        If bookType.IsInGroup(groupName) Then
            multi = -multi
        End If

        ' The main entry sits on the side opposite to the counter entry. For a sales invoice with
        ' multi = 1, BuchungSideIndex(-1) = 1 makes it debit, and the counter entry with
        ' BuchungSideIndex(1) = 0 is credit.
        Dim bi As AccountingEntry = CType(doc.CreateItem(WC.Finance.Objects.AccountingEntry.Guid), AccountingEntry)

        ' The collective document has no database id yet, so it is referenced through its unique
        ' id.
        bi.Properties("FinancialDocumentItem_FinancialDocument_ID").Value = New ResolveID(doc.UniqueId)
        bi.Properties("FinancialDocumentItem_Currency_ID").Value = t.GetValue(i, modeString + "Document_Currency_ID")
        bi.Properties("FinancialDocumentItem_Input_CurrencyRate").Value = t.GetValue(i, modeString + "Document_Input_CurrencyRate")
        bi.Properties("FinancialDocumentItem_CurrencyRate").Value = t.GetValue(i, modeString + "Document_CurrencyRate")
        bi.Properties("FinancialDocumentItem_CC_Currency_ID").Value = t.GetValue(i, modeString + "Document_CC_Currency_ID")
        bi.Properties("FinancialDocumentItem_CC_CurrencyRate").Value = t.GetValue(i, modeString + "Document_CC_CurrencyRate")

        ' The item-level account and FAC amount are used only when the item row has an account and
        ' the document is in none of the three listed groups. Otherwise the header account and the
        ' header FAC total are used.
        If itemFAC_ID <> 0 AndAlso Not Portal.IsBOIDInGroup(documentBoid, "ffa3593f-786b-4ce1-b6c9-b35df0af9653") _
           AndAlso Not Portal.IsBOIDInGroup(documentBoid, "9e255660-4695-4645-9fbe-d665e108147b") _
           AndAlso Not Portal.IsBOIDInGroup(documentBoid, "695f9fd1-7023-44ae-b061-05735e958d6e") Then  ' fremde, korrigierte FAC, ausser bei single entities

            bi.Properties("FinancialDocumentItem_FinancialAccount_ID").Value = itemFAC_ID
            bi.Properties("FinancialDocumentItem_FAC_Currency_ID").Value = t.GetValue(i, modeString + "DocumentItem_FAC_Currency_ID")
            bi.Properties("FinancialDocumentItem_FAC_CurrencyRate").Value = t.GetValue(i, modeString + "DocumentItem_FAC_CurrencyRate")
            ' For difference-tax and negative-tax documents the FAC amount includes the item tax.
            ' When the FAC currency is the company currency or the base currency instead of the
            ' document currency, the matching document total replaces it. Example: 100.00 + 19.00
            ' = 119.00 against a CC total of 119.02 becomes 119.02, with a warning.
            If isDiffTax OrElse isNegTax Then
                Dim amountFAC = CDec(t.GetValue(i, modeString + "DocumentItem_AmountFAC")) + CDec(t.GetValue(i, modeString + "DocumentItem_AmountTaxFAC"))


                Dim itemFAC_Currency = t.GetValueAsInt64(i, modeString + "DocumentItem_FAC_Currency_ID")

                'Kontrolle, dass die FAC in der Firmenwährung oder Belegwährung oder Basiswährng korrekt eingegeben wurde
                If itemFAC_Currency <> t.GetValueAsInt64(i, modeString + "Document_Currency_ID") Then
                    If itemFAC_Currency = t.GetValueAsInt64(i, modeString + "Document_CC_Currency_ID") Then
                        Dim totalAmountCC = CDec(t.GetValue(i, modeString + "Document_AmountTotalCC"))
                        If totalAmountCC <> amountFAC Then
                            ts.Warning1($"FAC amount {amountFAC:f2} for {Portal.Cache.GetItemTextMedium(documentBoid)} {documentId} replaced with amount in company currency {totalAmountCC:f2}")
                            amountFAC = totalAmountCC
                        End If
                    ElseIf itemFAC_Currency = CurrencyCalculatorFactory.Instance.BaseCurrency.Id Then
                        Dim totalAmountBC = CDec(t.GetValue(i, modeString + "Document_AmountTotalBC"))
                        If totalAmountBC <> amountFAC Then
                            ts.Warning1($"FAC amount {amountFAC:f2} for {Portal.Cache.GetItemTextMedium(documentBoid)} {documentId} replaced with amount in base currency {totalAmountBC:f2}")
                            amountFAC = totalAmountBC
                        End If
                    End If
                End If

                bi.Properties("FinancialDocumentItem_AmountFAC").Value = amountFAC
            Else
                bi.Properties("FinancialDocumentItem_AmountFAC").Value = CDec(t.GetValue(i, modeString + "DocumentItem_AmountFAC"))
            End If
        Else
            ' The header account, its currency and rate, and the header FAC total are used.
            bi.Properties("FinancialDocumentItem_FinancialAccount_ID").Value = CLng(t.GetValue(i, modeString + "Document_FinancialAccount_ID"))
            bi.Properties("FinancialDocumentItem_FAC_Currency_ID").Value = t.GetValue(i, modeString + "Document_FAC_Currency_ID")
            bi.Properties("FinancialDocumentItem_FAC_CurrencyRate").Value = t.GetValue(i, modeString + "Document_FAC_CurrencyRate")
            bi.Properties("FinancialDocumentItem_AmountFAC").Value = CDec(t.GetValue(i, modeString + "Document_AmountTotalFAC"))
        End If
        ' The account sign must be set before UpdateAmounts, which multiplies every amount by it.
        SetFinancialAccountSign(bi, CLng(bi.Properties("FinancialDocumentItem_FinancialAccount_ID").Value))
        ' SetSign reads the side, so the side has to be assigned first.
        bi.Properties("FinancialDocumentItem_AccountingSide_Dimension_ID").Value = itemBOIDs(BuchungSideIndex(-multi))
        SetSign(bi)

        ' Unsigned document totals; UpdateAmounts copies them to the display fields and then
        ' applies the combined sign.
        bi.Properties("FinancialDocumentItem_Amount").Value = CDec(t.GetValue(i, modeString + "Document_AmountTotal"))
        bi.Properties("FinancialDocumentItem_AmountBC").Value = CDec(t.GetValue(i, modeString + "Document_AmountTotalBC"))
        bi.Properties("FinancialDocumentItem_AmountCC").Value = CDec(t.GetValue(i, modeString + "Document_AmountTotalCC"))
        UpdateAmounts(bi, sumBC, sumCC)
        ' Every entry created here gets cancellation sign 1.
        bi.Properties("FinancialDocumentItem_CancellationSign").Value = 1D

        bi.SaveAndCloseToDBScript(dbs)

        Dim taxAmount As Decimal = 0
        Dim taxAmountBC As Decimal = 0
        Dim taxAmountCC As Decimal = 0
        ' create accounting entry for taxes of sales of service
        ' 47710 Mehrwertsteuer 7,00%
        ' 10000 Forderungen aus Lieferungen und Leistungen
        If itemFAC_ID <> 0 OrElse dtItems.RowCount = 0 Then
            bi = CType(doc.CreateItem(WC.Finance.Objects.AccountingEntry.Guid), AccountingEntry)

            bi.Properties("FinancialDocumentItem_FinancialDocument_ID").Value = New ResolveID(doc.UniqueId)
            bi.Properties("FinancialDocumentItem_Currency_ID").Value = t.GetValue(i, modeString + "Document_Currency_ID")
            bi.Properties("FinancialDocumentItem_CurrencyRate").Value = t.GetValue(i, modeString + "Document_CurrencyRate")
            bi.Properties("FinancialDocumentItem_Input_CurrencyRate").Value = t.GetValue(i, modeString + "Document_Input_CurrencyRate")
            bi.Properties("FinancialDocumentItem_CC_Currency_ID").Value = t.GetValue(i, modeString + "Document_CC_Currency_ID")
            bi.Properties("FinancialDocumentItem_CC_CurrencyRate").Value = t.GetValue(i, modeString + "Document_CC_CurrencyRate")

            ' For the three listed groups the item account goes on the counter entry, so the main
            ' entry above took the header account. For all others the header account is used here.
            If itemFAC_ID <> 0 Then
                If Portal.IsBOIDInGroup(documentBoid, "ffa3593f-786b-4ce1-b6c9-b35df0af9653") OrElse Portal.IsBOIDInGroup(documentBoid, "9e255660-4695-4645-9fbe-d665e108147b") OrElse Portal.IsBOIDInGroup(documentBoid, "695f9fd1-7023-44ae-b061-05735e958d6e") Then  ' singleentity behandeln wie Warenbewegung, nur die Konto-FAC'en ein Ausgangsbasiert
                    bi.Properties("FinancialDocumentItem_FinancialAccount_ID").Value = itemFAC_ID
                    SetFinancialAccountSign(bi, itemFAC_ID)
                    bi.Properties("FinancialDocumentItem_FAC_Currency_ID").Value = t.GetValue(i, modeString + "DocumentItem_FAC_Currency_ID")
                    bi.Properties("FinancialDocumentItem_FAC_CurrencyRate").Value = t.GetValue(i, modeString + "DocumentItem_FAC_CurrencyRate")
                    bi.Properties("FinancialDocumentItem_AmountFAC").Value = CDec(t.GetValue(i, modeString + "DocumentItem_AmountFAC"))

                Else
                    Dim tmpItemFAC_ID As Long = CLng(t.GetValue(i, modeString + "Document_FinancialAccount_ID"))
                    bi.Properties("FinancialDocumentItem_FinancialAccount_ID").Value = tmpItemFAC_ID
                    SetFinancialAccountSign(bi, tmpItemFAC_ID)
                    bi.Properties("FinancialDocumentItem_FAC_Currency_ID").Value = t.GetValue(i, modeString + "Document_FAC_Currency_ID")
                    bi.Properties("FinancialDocumentItem_FAC_CurrencyRate").Value = t.GetValue(i, modeString + "Document_FAC_CurrencyRate")
                    bi.Properties("FinancialDocumentItem_AmountFAC").Value = CDec(t.GetValue(i, modeString + "Document_AmountTotalFAC"))
                End If
            Else ' FAC auf Belegkopf 
                ' Without item lines the account comes from the document's bank account. Its
                ' currency chooses the FAC rate and amount: the document currency takes the
                ' document total, the company currency (documentCurrencyID) takes the CC total,
                ' the base currency takes rate 1 and the BC total, and any other currency converts
                ' the total at the document date.
                Dim tmpItemFAC_ID As Long = Portal.Cache.GetItemID(CLng(t.GetValue(i, modeString + "Document_BankAccount_ID")), "[{BankAccount_FinancialAccount_ID}]")
                bi.Properties("FinancialDocumentItem_FinancialAccount_ID").Value = tmpItemFAC_ID
                SetFinancialAccountSign(bi, tmpItemFAC_ID)
                Dim facCurrency As Long = Portal.Cache.GetItemID(tmpItemFAC_ID, "[{FinancialAccount_Currency_ID}]")
                bi.Properties("FinancialDocumentItem_FAC_Currency_ID").Value = facCurrency
                If facCurrency = CLng(t.GetValue(i, modeString + "Document_Currency_ID")) Then
                    bi.Properties("FinancialDocumentItem_FAC_CurrencyRate").Value = t.GetValue(i, modeString + "Document_CurrencyRate")
                    bi.Properties("FinancialDocumentItem_AmountFAC").Value = CDec(t.GetValue(i, modeString + "Document_AmountTotal"))
                ElseIf facCurrency = documentCurrencyID Then
                    bi.Properties("FinancialDocumentItem_FAC_CurrencyRate").Value = t.GetValue(i, modeString + "Document_CC_CurrencyRate")
                    bi.Properties("FinancialDocumentItem_AmountFAC").Value = CDec(t.GetValue(i, modeString + "Document_AmountTotalCC"))
                ElseIf facCurrency = CurrencyCalculatorFactory.Instance.BaseCurrency.Id Then
                    bi.Properties("FinancialDocumentItem_FAC_CurrencyRate").Value = 1
                    bi.Properties("FinancialDocumentItem_AmountFAC").Value = CDec(t.GetValue(i, modeString + "Document_AmountTotalBC"))
                Else
                    bi.Properties("FinancialDocumentItem_FAC_CurrencyRate").Value = CurrencyCalculatorFactory.Instance.GetExchangeRate(facCurrency, CLng(t.GetValue(i, modeString + "Document_Company_ID")), dt)
                    bi.Properties("FinancialDocumentItem_AmountFAC").Value = CurrencyCalculatorFactory.Instance.Change(CDec(t.GetValue(i, modeString + "Document_AmountTotal")), CLng(t.GetValue(i, modeString + "Document_Currency_ID")), facCurrency, CLng(t.GetValue(i, modeString + "Document_Company_ID")), dt)
                End If
            End If

            ' BuchungSideIndex(multi) gives the side opposite to the main entry's
            ' BuchungSideIndex(-multi).
            bi.Properties("FinancialDocumentItem_AccountingSide_Dimension_ID").Value = itemBOIDs(BuchungSideIndex(multi))
            SetSign(bi)

            Dim amount As Decimal = CDec(t.GetValue(i, modeString + "Document_AmountTotal"))
            Dim amountBC As Decimal = CDec(t.GetValue(i, modeString + "Document_AmountTotalBC"))
            Dim amountCC As Decimal = CDec(t.GetValue(i, modeString + "Document_AmountTotalCC"))

            ' Net amounts are booked and the tax is passed only as absolute runtime values with a
            ' tax code. Example: a total of 119.00 with tax 19.00 books 100.00, and the FAC amount
            ' becomes the FAC total minus the FAC tax.
            If isDiffTax OrElse isNegTax Then ' negitve Steuer, da das Unternehmen eine Forderung/Verbindlichkeit  eingeht beim Verkauf/Kauf
                Dim amountFAC = CDec(t.GetValue(i, modeString + "Document_AmountTotalFAC"))
                Dim itemAmountTax = CDec(t.GetValue(i, modeString + "Document_AmountTax"))
                Dim itemAmountTaxBC = CDec(t.GetValue(i, modeString + "Document_AmountTaxBC"))
                Dim itemAmountTaxCC = CDec(t.GetValue(i, modeString + "Document_AmountTaxCC"))
                Dim itemAmountTaxFAC = CDec(t.GetValue(i, modeString + "Document_AmountTaxFAC"))
                bi.Properties("Runtime_AmountTax").Value = Math.Abs(itemAmountTax)
                bi.Properties("Runtime_AmountTaxBC").Value = Math.Abs(itemAmountTaxBC)
                bi.Properties("Runtime_AmountTaxCC").Value = Math.Abs(itemAmountTaxCC)
                bi.Properties("Runtime_AmountTaxFAC").Value = Math.Abs(itemAmountTaxFAC)
                bi.InvariantValidationSettings = AccountingEntryValidator.ValidationSettings.RevenueOrCostCorrectionValidation


                amount -= itemAmountTax
                amountBC -= itemAmountTaxBC
                amountCC -= itemAmountTaxCC


                bi.Properties("FinancialDocumentItem_AmountFAC").Value = amountFAC - itemAmountTaxFAC
                'Daten der Steuerberechnung
                Dim tmpItemFAC_ID As Long = 0
                tmpItemFAC_ID = CLng(t.GetValue(i, modeString + "DocumentItem_Taxcode_ID"))
                bi.Properties("FinancialDocumentItem_Taxcode_ID").Value = tmpItemFAC_ID
                bi.Properties("FinancialDocumentItem_Project_ID").Value = CLng(t.GetValue(i, modeString + "Document_Project_ID"))
            ElseIf isCostAllocation Then
                Dim itemAmountTax = CDec(t.GetValue(i, modeString + "Document_AmountTax"))
                Dim itemAmountTaxBC = CDec(t.GetValue(i, modeString + "Document_AmountTaxBC"))
                Dim itemAmountTaxCC = CDec(t.GetValue(i, modeString + "Document_AmountTaxCC"))
                Dim itemAmountTaxFAC = CDec(t.GetValue(i, modeString + "Document_AmountTaxFAC"))
                bi.Properties("Runtime_AmountTax").Value = Math.Abs(itemAmountTax)
                bi.Properties("Runtime_AmountTaxBC").Value = Math.Abs(itemAmountTaxBC)
                bi.Properties("Runtime_AmountTaxCC").Value = Math.Abs(itemAmountTaxCC)
                bi.Properties("Runtime_AmountTaxFAC").Value = Math.Abs(itemAmountTaxFAC)
                Dim itemAmount = CDec(t.GetValue(i, modeString + "DocumentItem_Amount"))
                If itemAmount > 0 Then
                    amount = itemAmount
                    amountBC = CDec(t.GetValue(i, modeString + "DocumentItem_AmountBC"))
                    amountCC = CDec(t.GetValue(i, modeString + "DocumentItem_AmountCC"))
                Else
                    amount = amount - itemAmountTax
                    amountBC = amountBC - itemAmountTaxBC
                    amountCC = amountCC - itemAmountTaxCC
                End If
                'Daten der Steuerberechnung
                Dim tmpItemFAC_ID As Long = 0
                tmpItemFAC_ID = CLng(t.GetValue(i, modeString + "DocumentItem_Taxcode_ID"))
                bi.Properties("FinancialDocumentItem_Taxcode_ID").Value = tmpItemFAC_ID
            End If
            ' These amounts are still unsigned here; UpdateAmounts applies the sign and adds the
            ' tax to sumBC/sumCC because a tax code is set.
            bi.Properties("FinancialDocumentItem_Amount").Value = amount
            bi.Properties("FinancialDocumentItem_AmountBC").Value = amountBC
            bi.Properties("FinancialDocumentItem_AmountCC").Value = amountCC
            bi.Properties("FinancialDocumentItem_CancellationSign").Value = 1D
            UpdateAmounts(bi, sumBC, sumCC)
            bi.SaveAndCloseToDBScript(dbs)
        Else

            ' One entry per item line, each carrying its project, personnel, business unit, cost
            ' unit, profit centre, tax code and account.
            For j = 0 To dtItems.RowCount - 1
                Dim lineBi As AccountingEntry = CType(doc.CreateItem(WC.Finance.Objects.AccountingEntry.Guid), AccountingEntry)

                lineBi.Properties("FinancialDocumentItem_FinancialDocument_ID").Value = New ResolveID(doc.UniqueId)
                lineBi.Properties("FinancialDocumentItem_Currency_ID").Value = t.GetValue(i, modeString + "Document_Currency_ID")
                lineBi.Properties("FinancialDocumentItem_Input_CurrencyRate").Value = t.GetValue(i, modeString + "Document_Input_CurrencyRate")

                lineBi.Properties("FinancialDocumentItem_CurrencyRate").Value = t.GetValue(i, modeString + "Document_CurrencyRate")
                lineBi.Properties("FinancialDocumentItem_CC_Currency_ID").Value = t.GetValue(i, modeString + "Document_CC_Currency_ID")
                lineBi.Properties("FinancialDocumentItem_CC_CurrencyRate").Value = t.GetValue(i, modeString + "Document_CC_CurrencyRate")
                Dim _text As String = CStr(dtItems.GetValue(j, modeString + "DocumentItem_Name"))
                Dim _text2 As String = CStr(dtItems.GetValue(j, modeString + "DocumentItem_Name2"))
                ' A non-empty second name is appended after a comma, for example "Cable" and "3 m"
                ' give "Cable, 3 m".
                If _text2 <> "" Then
                    _text = _text & ", " & _text2
                End If
                lineBi.Properties("FinancialDocumentItem_Text").Value = TextConverter.TrimCRLFs(_text)
                lineBi.Properties("FinancialDocumentItem_Project_ID").Value = dtItems.GetValue(j, modeString + "DocumentItem_Project_ID")
                lineBi.Properties("FinancialDocumentItem_Personnel_ID").Value = dtItems.GetValue(j, modeString + "DocumentItem_Personnel_ID")
                lineBi.Properties("FinancialDocumentItem_BusinessUnit_Dimension_ID").Value = dtItems.GetValue(j, modeString + "DocumentItem_BusinessUnit_Dimension_ID")
                lineBi.Properties("FinancialDocumentItem_CostUnit_ID").Value = dtItems.GetValue(j, modeString + "DocumentItem_CostUnit_ID")
                lineBi.Properties("FinancialDocumentItem_ProfitCenter_Dimension_ID").Value = dtItems.GetValue(j, modeString + "DocumentItem_ProfitCenter_Dimension_ID")
                'Daten der Steuerberechnung
                Dim taxcodeId As Long = CLng(dtItems.GetValue(j, modeString + "DocumentItem_Taxcode_ID"))
                lineBi.Properties("FinancialDocumentItem_Taxcode_ID").Value = taxcodeId
                Dim tmpItemFAC_ID As Long = CLng(dtItems.GetValue(j, modeString + "DocumentItem_FinancialAccount_ID"))
                lineBi.Properties("FinancialDocumentItem_FinancialAccount_ID").Value = tmpItemFAC_ID
                SetFinancialAccountSign(lineBi, tmpItemFAC_ID)
                lineBi.Properties("FinancialDocumentItem_FAC_Currency_ID").Value = dtItems.GetValue(j, modeString + "DocumentItem_FAC_Currency_ID")
                lineBi.Properties("FinancialDocumentItem_FAC_CurrencyRate").Value = dtItems.GetValue(j, modeString + "DocumentItem_FAC_CurrencyRate")
                Dim itemAmount = CDec(dtItems.GetValue(j, modeString + "DocumentItem_Amount"))            ' in belegwährung
                Dim itemAmountBC = CDec(dtItems.GetValue(j, modeString + "DocumentItem_AmountBC"))          ' in Base Currency
                Dim itemAmountCC = CDec(dtItems.GetValue(j, modeString + "DocumentItem_AmountCC"))           ' in Company Currency
                Dim itemAmountFAC = CDec(dtItems.GetValue(j, modeString + "DocumentItem_AmountFAC"))          ' in Financial Account Currency
                Dim itemAmountTax = CDec(dtItems.GetValue(j, modeString + "DocumentItem_AmountTax"))          ' in Belegwährung
                Dim itemAmountTaxBC = CDec(dtItems.GetValue(j, modeString + "DocumentItem_AmountTaxBC"))       ' in Base Currency
                Dim itemAmountTaxCC = CDec(dtItems.GetValue(j, modeString + "DocumentItem_AmountTaxCC"))       ' in Company Currency
                Dim itemAmountTaxFAC = CDec(dtItems.GetValue(j, modeString + "DocumentItem_AmountTaxFAC"))      ' in Financial Account Currency

                ' Kosten allocation Anpassung (mehr als eine Position)
                ' Anpassung die erste Position trägt die anteilige Differenz und die zweite entsprechend weniger
                Dim itemBOID As Long = CLng(dtItems.GetValue(j, modeString + "DocumentItem_BOID"))
                ' A zero amount carries no direction, so the sign of the price decides. With multi
                ' = 1 and a price of -5, prizecalc = -1 gives index 1, debit.
                If itemAmount = 0 Then
                    Dim prizecalc As Decimal = 1
                    If CDec(dtItems.GetValue(j, modeString + "DocumentItem_Prize")) < 0 Then prizecalc = -1
                    lineBi.Properties("FinancialDocumentItem_AccountingSide_Dimension_ID").Value = itemBOIDs(BuchungSideIndex(multi * prizecalc))
                Else
                    ' Example: a sales line of -20 with multi = 1 gives -20 and so debit; +20
                    ' gives credit.
                    lineBi.Properties("FinancialDocumentItem_AccountingSide_Dimension_ID").Value = itemBOIDs(BuchungSideIndex(multi * itemAmount))
                End If
                SetSign(lineBi)

                ' Absolute values, because the side already carries the direction and
                ' UpdateAmounts reapplies the sign.
                lineBi.Properties("FinancialDocumentItem_Amount").Value = Math.Abs(itemAmount)
                lineBi.Properties("FinancialDocumentItem_AmountBC").Value = Math.Abs(itemAmountBC)
                lineBi.Properties("FinancialDocumentItem_AmountCC").Value = Math.Abs(itemAmountCC)
                lineBi.Properties("FinancialDocumentItem_AmountFAC").Value = Math.Abs(itemAmountFAC)

                lineBi.Properties("Runtime_AmountTax").Value = Math.Abs(itemAmountTax)
                lineBi.Properties("Runtime_AmountTaxBC").Value = Math.Abs(itemAmountTaxBC)
                lineBi.Properties("Runtime_AmountTaxCC").Value = Math.Abs(itemAmountTaxCC)
                lineBi.Properties("Runtime_AmountTaxFAC").Value = Math.Abs(itemAmountTaxFAC)

                UpdateAmounts(lineBi, sumBC, sumCC)

                lineBi.Properties("FinancialDocumentItem_CancellationSign").Value = 1D
                ' Discount lines get their own validation settings.
                If itemBOID = WC.Sales.Objects.DocumentDiscountLine.Id OrElse itemBOID = WC.Sales.Objects.SubtotalDiscountLine.Id Then
                    lineBi.InvariantValidationSettings = AccountingEntryValidator.ValidationSettings.DiscountLineValidation
                End If
                lineBi.SaveAndCloseToDBScript(dbs)
            Next
        End If

        ' create accounting entry for rounding 
        ' <452000> Rundung auf Mehrwertsteuer
        ' <44700> Rundung

        Dim amountTaxRoundingDiff = CDec(t.GetValue(i, modeString + "Document_AmountTaxRoundingDiff"))
        ' A non-zero value in each of these three fields adds one rounding entry, booked to the
        ' company's rounding accounts that the loading query guarantees are set.
        Dim amountRoundingDiff = CDec(t.GetValue(i, modeString + "Document_AmountRoundingDiff"))
        Dim amountRoundingCorrection = CDec(t.GetValue(i, modeString + "Document_AmountRoundingCorrection"))

        ' The side follows multi times the difference. Example: multi = 1 and -0.01 gives debit
        ' with a display amount of 0.01. Only UpdateSums is applied, not UpdateAmounts.
        If amountTaxRoundingDiff <> 0 Then
            Dim roundingBi As BusinessItem = doc.CreateItem("acc41bc9-0b5a-4739-89ff-66e7de425825", False)

            roundingBi.Properties("FinancialDocumentItem_FinancialDocument_ID").Value = New ResolveID(doc.UniqueId)

            roundingBi.Properties("FinancialDocumentItem_Text").Value = GetCaptionByKey("Currency_" + modeString + "TaxMod")
            roundingBi.Properties("FinancialDocumentItem_Currency_ID").Value = t.GetValue(i, modeString + "Document_Currency_ID")
            roundingBi.Properties("FinancialDocumentItem_Input_CurrencyRate").Value = t.GetValue(i, modeString + "Document_Input_CurrencyRate")
            roundingBi.Properties("FinancialDocumentItem_CC_Currency_ID").Value = t.GetValue(i, modeString + "Document_CC_Currency_ID")
            roundingBi.Properties("FinancialDocumentItem_CC_CurrencyRate").Value = t.GetValue(i, modeString + "Document_CC_CurrencyRate")
            roundingBi.Properties("FinancialDocumentItem_FinancialAccount_ID").Value = t.GetValue(i, "Company_TaxRoundingDiff_FinancialAccount_ID")

            roundingBi.Properties("FinancialDocumentItem_AccountingSide_Dimension_ID").Value = itemBOIDs(BuchungSideIndex(multi * amountTaxRoundingDiff))
            roundingBi.Properties("FinancialDocumentItem_AmountDisplay").Value = Math.Abs(amountTaxRoundingDiff)
            roundingBi.Properties("FinancialDocumentItem_CancellationSign").Value = 1D

            UpdateSums(roundingBi, sumBC, sumCC)
            roundingBi.SaveAndCloseToDBScript(dbs)
        End If
        ' Currency rounding difference, booked to the company's currency rounding account.
        If amountRoundingDiff <> 0 Then
            Dim roundingBi As BusinessItem = doc.CreateItem("acc41bc9-0b5a-4739-89ff-66e7de425825", False)

            roundingBi.Properties("FinancialDocumentItem_FinancialDocument_ID").Value = New ResolveID(doc.UniqueId)

            roundingBi.Properties("FinancialDocumentItem_Text").Value = GetCaptionByKey("Currency_" + modeString + "Mod")
            roundingBi.Properties("FinancialDocumentItem_Currency_ID").Value = t.GetValue(i, modeString + "Document_Currency_ID")
            roundingBi.Properties("FinancialDocumentItem_Input_CurrencyRate").Value = t.GetValue(i, modeString + "Document_Input_CurrencyRate")
            roundingBi.Properties("FinancialDocumentItem_CC_Currency_ID").Value = t.GetValue(i, modeString + "Document_CC_Currency_ID")
            roundingBi.Properties("FinancialDocumentItem_CC_CurrencyRate").Value = t.GetValue(i, modeString + "Document_CC_CurrencyRate")
            roundingBi.Properties("FinancialDocumentItem_FinancialAccount_ID").Value = t.GetValue(i, "Company_CurrencyRoundingDiff_FinancialAccount_ID")

            roundingBi.Properties("FinancialDocumentItem_AccountingSide_Dimension_ID").Value = itemBOIDs(BuchungSideIndex(multi * amountRoundingDiff))
            roundingBi.Properties("FinancialDocumentItem_AmountDisplay").Value = Math.Abs(amountRoundingDiff)
            roundingBi.Properties("FinancialDocumentItem_CancellationSign").Value = 1D

            UpdateSums(roundingBi, sumBC, sumCC)
            roundingBi.SaveAndCloseToDBScript(dbs)
        End If
        ' Rounding correction, booked to the same currency rounding account.
        If amountRoundingCorrection <> 0 Then
            Dim roundingBi As BusinessItem = doc.CreateItem("acc41bc9-0b5a-4739-89ff-66e7de425825", False)

            roundingBi.Properties("FinancialDocumentItem_FinancialDocument_ID").Value = New ResolveID(doc.UniqueId)

            roundingBi.Properties("FinancialDocumentItem_Text").Value = GetCaptionByKey("PurchaseDocument_AmountRoundingCorrection")
            roundingBi.Properties("FinancialDocumentItem_Currency_ID").Value = t.GetValue(i, modeString + "Document_Currency_ID")
            roundingBi.Properties("FinancialDocumentItem_Input_CurrencyRate").Value = t.GetValue(i, modeString + "Document_Input_CurrencyRate")
            roundingBi.Properties("FinancialDocumentItem_CC_Currency_ID").Value = t.GetValue(i, modeString + "Document_CC_Currency_ID")
            roundingBi.Properties("FinancialDocumentItem_CC_CurrencyRate").Value = t.GetValue(i, modeString + "Document_CC_CurrencyRate")
            roundingBi.Properties("FinancialDocumentItem_FinancialAccount_ID").Value = t.GetValue(i, "Company_CurrencyRoundingDiff_FinancialAccount_ID")

            roundingBi.Properties("FinancialDocumentItem_AccountingSide_Dimension_ID").Value = itemBOIDs(BuchungSideIndex(multi * amountRoundingCorrection))
            roundingBi.Properties("FinancialDocumentItem_AmountDisplay").Value = Math.Abs(amountRoundingCorrection)
            roundingBi.Properties("FinancialDocumentItem_CancellationSign").Value = 1D

            UpdateSums(roundingBi, sumBC, sumCC)

            roundingBi.SaveAndCloseToDBScript(dbs)
        End If

        ' Must follow every entry, because it works on the final sumBC and sumCC. It receives the
        ' company currency, the script, the collective document GUID, both sums, and the document
        ' currency, company and date.
        createRoundingEntriesHelper.CreateRoundingEntries(documentCurrencyID, dbs, 0, doc.GUID, sumBC, sumCC, CLng(t.GetValue(i, modeString + "Document_Currency_ID")), CLng(t.GetValue(i, modeString + "Document_Company_ID")), CDate(t.GetValue(i, modeString + "Document_Date")))


        ' Closing comes after all entries have been created under the collective document; the
        ' unlock that follows ends the lock taken at the start of the script.
        doc.CloseToDBScript(dbs)

        ' unlock document
        dbs.AddUnlockItem(documentId, documentBoid)
    End Sub

    ''' <summary>
    ''' The account sign is the CustomMoney01 value of the account's type dimension, read through
    ''' the cache. It is set as a managed value.
    ''' </summary>
    Private Sub SetFinancialAccountSign(bookBI As BusinessItem, faID As Long)
        Dim faTypeID As Long = Portal.Cache.GetItemID(faID, "[{FinancialAccount_Type_Dimension_ID}]")
        Dim faSign As Decimal = Portal.Cache.GetItemDecimal(faTypeID, "[{Dimension_CustomMoney01}]")
        bookBI.Properties("FinancialDocumentItem_FinancialAccountSign").ManagedValue = faSign
    End Sub

    ''' <summary>
    ''' Debit gives -1 and every other side gives +1. The side property must be set before the call.
    ''' </summary>
    Private Sub SetSign(bookBI As BusinessItem)
        If CLng(bookBI.Properties("FinancialDocumentItem_AccountingSide_Dimension_ID").Value) = Portal.GetItemIDbyGUID(WC.Finance.Dimensions.AccountingSideDebit.Guid) Then
            bookBI.Properties("FinancialDocumentItem_Sign").ManagedValue = -1D
        Else
            bookBI.Properties("FinancialDocumentItem_Sign").ManagedValue = 1D
        End If
    End Sub

    ' Do not use for amount calculation
    Private Function UpdateSums(bookBI As BusinessItem, ByRef sumBC As Decimal, ByRef sumCC As Decimal) As Decimal
        Dim res As Decimal

        ' Adds the entry's BC and CC amounts times the account sign to the running sums. Example:
        ' AmountBC -100 with account sign 1 subtracts 100 from sumBC.
        Dim itemAmountBC = CDec(bookBI.Properties("FinancialDocumentItem_AmountBC").Value)
        Dim itemAmountCC = CDec(bookBI.Properties("FinancialDocumentItem_AmountCC").Value)

        Dim itemFAC_Sign = CDec(bookBI.Properties("FinancialDocumentItem_FinancialAccountSign").Value)
        sumBC += itemAmountBC * itemFAC_Sign
        sumCC += itemAmountCC * itemFAC_Sign

        Return res
    End Function

    ''' <summary>
    ''' Requires the amounts, tax code, runtime tax values, account sign and side sign to be set.
    ''' The display fields get the unsigned amounts, the tax is added to the sums with the side
    ''' sign, and an inclusive tax code raises the display amounts by the tax. The amounts are then
    ''' multiplied by account sign times side sign, and UpdateSums adds them. Example: 100 on debit
    ''' with account sign 1 becomes -100 and adds -100 to sumBC.
    ''' </summary>
    Private Sub UpdateAmounts(bookBI As BusinessItem, ByRef sumBC As Decimal, ByRef sumCC As Decimal)
        Dim itemAmount = CDec(bookBI.Properties("FinancialDocumentItem_Amount").Value)
        Dim itemAmountBC = CDec(bookBI.Properties("FinancialDocumentItem_AmountBC").Value)
        Dim itemAmountCC = CDec(bookBI.Properties("FinancialDocumentItem_AmountCC").Value)
        Dim itemAmountFAC = CDec(bookBI.Properties("FinancialDocumentItem_AmountFAC").Value)

        bookBI.Properties("FinancialDocumentItem_AmountDisplay").Value = itemAmount
        bookBI.Properties("FinancialDocumentItem_AmountDisplayBC").Value = itemAmountBC
        bookBI.Properties("FinancialDocumentItem_AmountDisplayCC").Value = itemAmountCC
        bookBI.Properties("FinancialDocumentItem_AmountDisplayFAC").Value = itemAmountFAC


        ' Display amount must include tax

        Dim itemTax As Long = CLng(bookBI.Properties("FinancialDocumentItem_Taxcode_ID").Value)
        ' Only entries with a tax code take part in the tax handling; without one the runtime tax
        ' values are ignored.
        If itemTax <> 0 Then
            Dim itemAmountTax = CDec(bookBI.Properties("Runtime_AmountTax").Value)
            Dim itemAmountTaxBC = CDec(bookBI.Properties("Runtime_AmountTaxBC").Value)
            Dim itemAmountTaxCC = CDec(bookBI.Properties("Runtime_AmountTaxCC").Value)
            Dim itemSign = CDec(bookBI.Properties("FinancialDocumentItem_Sign").Value)

            ' BC Amount
            sumBC += itemAmountTaxBC * itemSign

            ' CC Amount
            If (CLng(bookBI.Properties("FinancialDocumentItem_CC_Currency_ID").Value) = CLng(bookBI.Properties("FinancialDocumentItem_Currency_ID").Value)) Then
                ' The CC tax source depends on the company currency: the document currency uses
                ' the document-currency tax, the base currency uses the BC tax, and any other
                ' currency uses the CC tax.
                sumCC += (itemAmountTax * itemSign)
            ElseIf CLng(bookBI.Properties("FinancialDocumentItem_CC_Currency_ID").Value) = CurrencyCalculatorFactory.Instance.BaseCurrency.Id Then
                sumCC += (itemAmountTaxBC * itemSign)
            Else
                sumCC += (itemAmountTaxCC * itemSign)
            End If


            ' A missing or unparsable IsInclusive value counts as False.
            If TextConverter.ToBoolean(Portal.Cache.GetItemTextFormatted(itemTax, "[{Taxcode_IsInclusive}]"), False) Then
                bookBI.Properties("FinancialDocumentItem_AmountDisplay").Value = itemAmount + itemAmountTax
                bookBI.Properties("FinancialDocumentItem_AmountDisplayBC").Value = itemAmountBC + itemAmountTaxBC
                bookBI.Properties("FinancialDocumentItem_AmountDisplayCC").Value = itemAmountCC + itemAmountTaxCC
                bookBI.Properties("FinancialDocumentItem_AmountDisplayFAC").Value = itemAmountFAC + CDec(bookBI.Properties("Runtime_AmountTaxFAC").Value)
            End If
        End If

        ' yes, just a common sign
        Dim sign1 As Decimal = CDec(bookBI.Properties("FinancialDocumentItem_FinancialAccountSign").Value) * CDec(bookBI.Properties("FinancialDocumentItem_Sign").Value)

        ' sign1 is ±1. Example: account sign -1 and credit sign +1 give -1, so 50 becomes -50.
        bookBI.Properties("FinancialDocumentItem_Amount").Value = itemAmount * sign1
        bookBI.Properties("FinancialDocumentItem_AmountBC").Value = itemAmountBC * sign1
        bookBI.Properties("FinancialDocumentItem_AmountCC").Value = itemAmountCC * sign1
        bookBI.Properties("FinancialDocumentItem_AmountFAC").Value = itemAmountFAC * sign1

        UpdateSums(bookBI, sumBC, sumCC)

    End Sub

    ''' <summary>
    ''' Zero maps to index 0, the credit side, like any positive value.
    ''' </summary>
    Private Function BuchungSideIndex(amount As Decimal) As Integer
        If amount >= 0 Then
            Return 0
        Else
            Return 1
        End If
    End Function

#End Region

#Region "ExpenseReport"


    ''' <summary>
    ''' Returns an empty result on cancellation or when no ids are given. Otherwise it loads the
    ''' transferable expense reports within the transfer period, each with the count of its expenses
    ''' that have no transfer id yet. Unlike the document paths, the company's rounding accounts are
    ''' not required.
    ''' </summary>
    Private Function TranferExpenseReports(uniqueIds As IEnumerable(Of Nortavex.ObjectModel.ItemUniqueId), transferId As Long, progressChangedHandler As Action(Of Nortavex.ProgressEventArgs), cancellationToken As Threading.CancellationToken) As GeneralLedgerTransferResults
        If cancellationToken.IsCancellationRequested Then
            Return New GeneralLedgerTransferResults(0)
        End If

        If Not uniqueIds.Any() Then
            Return New GeneralLedgerTransferResults(0)
        End If

        Dim dids = uniqueIds.Select(Function(x) x.Id).ToList()

        ' ExpenseCount counts only expenses still without a transfer id, and it sets both the
        ' totals and the per-report counts below.
        Dim sql = $"SELECT PurchaseDocument_ID, PurchaseDocument_Number
, (SELECT COUNT(1) FROM terpExpenses WHERE Expense_ExpenseReport_ID = PurchaseDocument_ID AND Expense_FinancialTransfer_ID IS NULL) AS ExpenseCount
FROM terpPurchaseDocuments
JOIN terpExpensesReports ON ExpenseReport_ID = PurchaseDocument_ID
JOIN terpCompanies ON PurchaseDocument_Company_ID=Company_ID
WHERE [{{SQLTemplate.ExpenseReports.WhereTransferable}}]
AND [{{SQLTemplate.PurchaseDocuments.WhereInTransferPeriod}}]
AND PurchaseDocument_ID IN ({String.Join(",", dids)})
ORDER BY PurchaseDocument_Date, PurchaseDocument_BOID, PurchaseDocument_Number"
        sql = ReplaceSQL(sql)

        Dim t = Portal.GetTable(sql)

        If t.RowCount <> uniqueIds.Count Then
            ts.Warning1($"Expense report transfer expected to process [{uniqueIds.Count}] documents but loaded [{t.RowCount}]")
        End If

        Return TranferExpenseReports(t, transferId, progressChangedHandler, cancellationToken)
    End Function

    ''' <summary>
    ''' The total is the sum of positive ExpenseCount values, and reports with none are skipped
    ''' without being counted. Each report succeeds or fails as a whole by its count. Example:
    ''' reports with 3 and 2 expenses where the second fails give total 5, transferred 3, failed 2.
    ''' </summary>
    Private Function TranferExpenseReports(t As Table, transferId As Long, progressChangedHandler As Action(Of Nortavex.ProgressEventArgs), cancellationToken As Threading.CancellationToken) As GeneralLedgerTransferResults
        Dim totalEntriesCount As Integer = 0
        For i = 0 To t.RowCount - 1
            Dim entriesCount As Integer = t.GetValueAsInt32(i, "ExpenseCount")
            If entriesCount > 0 Then
                totalEntriesCount += entriesCount
            End If
        Next
        Dim result As New GeneralLedgerTransferResults(totalEntriesCount)

        For i = 0 To t.RowCount - 1
            Dim documentId As Long = t.GetValueAsInt64(i, "PurchaseDocument_ID")
            Dim expenseCount As Integer = t.GetValueAsInt32(i, "ExpenseCount")

            If expenseCount <> 0 Then
                Try
                    TranferExpenseReport(documentId, transferId, progressChangedHandler, cancellationToken, result)
                    result.IncrementTransferredCountBy(expenseCount)
                Catch ex As Exception
                    result.IncrementFailedCountBy(expenseCount)
                    ts.Error1(ex, $"Financial Transfer failed for document: {t.GetValueAsString(i, "PurchaseDocument_Number")}")
                End Try
                ' Checked only after a report that had expenses; the report in progress has
                ' already finished or failed.
                If cancellationToken.IsCancellationRequested Then
                    Exit For
                End If
            End If

        Next

        Return result
    End Function

    ''' <summary>
    ''' Everything for one report goes into one script. The script locks and checks the report, then
    ''' locks, transfers and unlocks each untransferred expense, updates the report's closed status,
    ''' unlocks the report and executes. Any exception, including cancellation, discards the whole
    ''' script, so no expense of the report is posted.
    ''' </summary>
    Private Sub TranferExpenseReport(expenseReportId As Long, transferId As Long, progressChangedHandler As Action(Of Nortavex.ProgressEventArgs), cancellationToken As Threading.CancellationToken, result As GeneralLedgerTransferResults)

        Dim sqlExpenseReport = $"SELECT PurchaseDocument_ID, PurchaseDocument_BOID, PurchaseDocument_Number, PurchaseDocument_Date
, PurchaseDocument_Company_ID, PurchaseDocument_CompanySite_ID, PurchaseDocument_CC_Currency_ID, terpServices.*, terpExpenses.*
FROM terpExpenses
JOIN terpServices ON Service_ID = Expense_ID
JOIN terpPurchaseDocuments ON PurchaseDocument_ID = Expense_ExpenseReport_ID
WHERE Expense_ExpenseReport_ID = {expenseReportId}"


        Dim expensesTable = Portal.GetTable(sqlExpenseReport)
        ' A report without any expense rows throws, and the caller counts it as failed.
        If expensesTable.RowCount = 0 Then
            Throw New InvalidOperationException($"Expense report [{expenseReportId}] contains no expenses")
        End If

        ' Validated before any statement is queued. Already transferred rows are checked too.
        AssertAccountingPeriods(expensesTable)

        Using dbs = Portal.CreateDBScript()
            dbs.AddBeginTransaction()
            dbs.AddCommitAllTransactionsOnExecute()

            'Sperren für nebenläufigen Vorgang
            Dim documentNumber As String = expensesTable.GetValueAsString(0, "PurchaseDocument_Number")
            ' The lock and check marks play the same role as in TransferDocument, but here an
            ' execute failure simply propagates to the caller's Catch.
            Dim bo As Long = CLng(expensesTable.GetValue(0, "PurchaseDocument_BOID"))

            dbs.AddMark("LOCK" + documentNumber)
            dbs.AddLockItem(expenseReportId, bo)

            'Check auf sichere Zuordnung
            dbs.AddMark("CHECK")
            dbs.AddCheck(BW2Global.CheckType.NonEmpty, ReplaceSQL($"SELECT PurchaseDocument_ID FROM terpPurchaseDocuments WHERE [{{SQLTemplate.ExpenseReports.WhereTransferable}}] AND PurchaseDocument_ID = {expenseReportId}"))

            'Einlesen der weiteren Werte des Dokuments folgt
            dbs.AddMark("")


            Dim transferredExpensesCount = 0

            For i = 0 To expensesTable.RowCount - 1
                ' Already transferred expenses are skipped and do not count toward
                ' transferredExpensesCount.
                If CLng(expensesTable.GetValue(i, "Expense_FinancialTransfer_ID")) <> 0 Then
                    Continue For
                End If

                Dim expenseId As Long = CLng(expensesTable.GetValue(i, "Expense_ID"))
                Dim expenseBoid As Long = CLng(expensesTable.GetValue(i, "Expense_BOID"))

                ' Each expense lock uses the report number in its mark, so a lock failure names
                ' the report.
                dbs.AddMark("LOCK" + documentNumber)
                dbs.AddLockItem(expenseId, expenseBoid)
                dbs.AddMark("")

                TransferExpense(dbs, expensesTable, i, transferId)

                dbs.AddUnlockItem(expenseId, expenseBoid)

                transferredExpensesCount += 1

                If progressChangedHandler IsNot Nothing Then
                    progressChangedHandler.Invoke(New Nortavex.ProgressEventArgs(result.TotalProcessed + i, result.TotalCount, $"Transferring {documentNumber}: {result.TransferredCount + i}/ {result.TotalCount}. Failed: {result.FailedCount}"))
                End If
                ' Throws instead of exiting, so the script is not executed and the caller counts
                ' the whole report as failed.
                If cancellationToken.IsCancellationRequested Then
                    Throw New OblaTec.BW2Browser.BusinessObjects.BW2CancelledByUserException("cancelled by user", Nothing)
                End If
            Next

            ' Throws when every row was skipped, for example when all expenses already carry a
            ' transfer id.
            If transferredExpensesCount = 0 Then
                Throw New InvalidOperationException($"Expense report [{documentNumber}] contains no expenses that can be transferred")
            End If

            ' Update connected Expense Report status (Folgebeleg)
            Services.ExpenseReport.UpdateClosedStatus(dbs, expenseReportId.ToString)

            ' The unlock is queued last, after all expense entries and the status update, just
            ' before the script runs.
            dbs.AddUnlockItem(expenseReportId, bo)
            dbs.Execute()
        End Using
    End Sub

    ''' <summary>
    ''' The company comes from the first row; every row belongs to the same report, so it has the
    ''' same company. Each expense's start date must fall inside an open period, otherwise the
    ''' method throws.
    ''' </summary>
    Private Shared Sub AssertAccountingPeriods(expensesTable As Table)
        Dim companyId As Long = CLng(expensesTable.GetValue(0, "PurchaseDocument_Company_ID"))
        Dim ap As New AccountingPeriods(companyId)

        For i = 0 To expensesTable.RowCount - 1
            Dim expenseDate As Date = CDate(expensesTable.GetValue(i, "Service_DateStart"))
            Dim expensePeriod = ap.GetPeriodByDate(expenseDate)
            If expensePeriod Is Nothing Then
                Throw New InvalidOperationException($"Expense date [{expenseDate:yyyy-MM-dd}] is not in an accounting period")
            End If
            If expensePeriod.IsClosed Then
                Throw New InvalidOperationException($"Expense date [{expenseDate:yyyy-MM-dd}] is in a closed accounting period" + $" [{expensePeriod.DateStart:yyyy-MM-dd}, {expensePeriod.DateEnd:yyyy-MM-dd}]")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds one collective document per expense with two entries. The credit entry goes to the
    ''' means-of-payment liability account for the gross amount in the expense currency. The expense
    ''' entry goes to the product account in company currency with an inclusive tax code. Several
    ''' consistency checks throw before or between the entries, which fails the whole report.
    ''' </summary>
    Private Sub TransferExpense(dbs As DBScript, expensesTable As Table, i As Integer, financialTransferId As Long)
        Dim expenseId As Long = CLng(expensesTable.GetValue(i, "Expense_ID"))

        'create collective document as BI
        Dim doc As BusinessItem = Portal.CreateItem(WC.Finance.Objects.CollectiveDocument.Guid, False)

        Dim expenseDate As Date = CDate(expensesTable.GetValue(i, "Service_DateStart"))
        Dim companyId As Long = CLng(expensesTable.GetValue(i, "PurchaseDocument_Company_ID"))
        Dim personnelId As Long = CLng(expensesTable.GetValue(i, "Service_Personnel_ID"))

        doc.Properties("FinancialDocument_Company_ID").Value = companyId
        doc.Properties("FinancialDocument_CompanySite_ID").Value = CLng(expensesTable.GetValue(i, "PurchaseDocument_CompanySite_ID"))
        doc.Properties("FinancialDocument_Status_Dimension_ID").Value = WC.Finance.Dimensions.FinancialDocumentStatusReleased.Id
        ' The collective-document type is looked up by GUID.
        doc.Properties("FinancialDocument_Type_Dimension_ID").Value = Portal.GetItemIDbyGUID("ed29e79a-4fdf-47b8-8805-35ef745cd1de")

        Dim remarks = TextConverter.TrimCRLFs(Nortavex.Controls.FormattedTextConverter.ConvertRtfToPlainText(CStr(expensesTable.GetValue(i, "Service_Remarks"))))
        Dim subject = CStr(expensesTable.GetValue(i, "Expense_Name"))
        ' Fallback text: personnel short text, ", ", the expense caption, " ", the report number
        ' and the first 20 characters of the remarks, with no separator before the remarks.
        If String.IsNullOrEmpty(subject) Then
            subject = Portal.Cache.GetItemTextShort(personnelId) + ", "
            subject += Portal.ConfigurationInfo.BusinessObjectInfos(W.Constants.CustomerServices.Objects.Expense.Id).CurrentCaption
            subject += " " + CStr(expensesTable.GetValue(i, "PurchaseDocument_Number"))
            subject += remarks.TruncateTo(20)
        End If
        doc.Properties("FinancialDocument_Text").Value = subject
        doc.Properties("FinancialDocument_Remarks").Value = remarks
        doc.Properties("FinancialDocument_Expense_ID").Value = expenseId
        doc.Properties("FinancialDocument_FinancialTransfer_ID").Value = financialTransferId
        doc.Properties("FinancialDocument_Date").Value = expenseDate
        doc.SaveToDBScript(dbs)

        Dim sumBC As Decimal = 0.0
        Dim sumCC As Decimal = 0.0

        'Daten der Steuerberechnung
        Dim currencyId As Long = CLng(expensesTable.GetValue(i, "Expense_Currency_ID"))
        Dim currencyRate As Decimal = CDec(expensesTable.GetValue(i, "Expense_CurrencyRate"))
        Dim inputCurrencyRate As Decimal = CDec(expensesTable.GetValue(i, "Expense_Input_CurrencyRate"))
        ' Row 0 is valid here because every row joins the same report document.
        Dim documentCurrencyId As Long = CLng(expensesTable.GetValue(0, "PurchaseDocument_CC_Currency_ID"))
        Dim documentCurrencyRate As Decimal = CDec(expensesTable.GetValue(i, "Service_CC_CurrencyRate"))
        ' The service's company currency must match the report's company currency.
        If documentCurrencyId <> CLng(expensesTable.GetValue(i, "Service_CC_Currency_ID")) Then
            Throw New InvalidOperationException()
        End If

        'Daten aus der Service-Position
        Dim amount = CDec(expensesTable.GetValue(i, "Service_CostAmount"))
        Dim amountBC = CDec(expensesTable.GetValue(i, "Service_CostAmountBC"))
        Dim amountCC = CDec(expensesTable.GetValue(i, "Service_CostAmountCC"))

        'Daten aus der Kostenposition
        Dim amountTax = CDec(expensesTable.GetValue(i, "Expense_CostAmountTax"))
        Dim amountTaxBC = CDec(expensesTable.GetValue(i, "Expense_CostAmountTaxBC"))
        Dim amountTaxCC = CDec(expensesTable.GetValue(i, "Expense_CostAmountTaxCC"))

        Dim amountDisplay = CDec(expensesTable.GetValue(i, "Expense_CostAmountDisplay"))

        'check calculations
        Dim currencyCalculator = CurrencyCalculatorFactory.Instance
        ' Exact decimal comparisons. The CC amount must equal the cost amount converted at the
        ' input rate, and the BC amount must equal that CC amount converted at the service's CC
        ' rate.
        Dim expectedAmountCC = currencyCalculator.ChangeUsingRate(amount, currencyId, documentCurrencyId, inputCurrencyRate)
        If amountCC <> expectedAmountCC Then
            Throw New InvalidOperationException($"Wrong amount in the company currency. Expected [{expectedAmountCC:f2}], actual [{amountCC:f2}]")
        End If
        Dim expectedAmountBC = currencyCalculator.ChangeUsingRate(amountCC, documentCurrencyId, currencyCalculator.BaseCurrency.Id, documentCurrencyRate)
        If amountBC <> expectedAmountBC Then
            Throw New InvalidOperationException($"Wrong amount in the base currency. Expected [{expectedAmountBC:f2}], actual [{amountBC:f2}]")
        End If

        ' create accounting entry for
        ' Kreditor 43410
        ' KK 1222
        Dim bi As BusinessItem = doc.CreateItem(WC.Finance.Objects.AccountingEntry.Guid)

        bi.Properties("FinancialDocumentItem_FinancialDocument_ID").Value = New ResolveID(doc.UniqueId)
        bi.Properties("FinancialDocumentItem_Currency_ID").Value = currencyId
        bi.Properties("FinancialDocumentItem_Input_CurrencyRate").Value = inputCurrencyRate
        bi.Properties("FinancialDocumentItem_CurrencyRate").Value = currencyRate
        bi.Properties("FinancialDocumentItem_CC_Currency_ID").Value = documentCurrencyId
        bi.Properties("FinancialDocumentItem_CC_CurrencyRate").Value = documentCurrencyRate

        ' The means-of-payment account must be a liability account kept in the expense currency,
        ' so that its FAC amount equals the gross expense amount.
        Dim tmpItemFAC_ID = CLng(expensesTable.GetValue(i, "Expense_MeansOfPayment_FinancialAccount_ID"))
        If Portal.Cache.GetItemID(tmpItemFAC_ID, "[{FinancialAccount_Currency_ID}]") <> currencyId Then
            Throw New InvalidOperationException("Financial account of the means of payment should be in the same currency as the expense")
        End If
        If Portal.Cache.GetItemID(tmpItemFAC_ID, "[{FinancialAccount_Type_Dimension_ID}]") <> WC.Finance.Dimensions.FinancialAccountTypeLiability.Id Then
            Throw New InvalidOperationException("Financial account of the means of payment should be a liability account")
        End If
        bi.Properties("FinancialDocumentItem_FinancialAccount_ID").Value = tmpItemFAC_ID
        bi.Properties("FinancialDocumentItem_FAC_Currency_ID").Value = currencyId
        bi.Properties("FinancialDocumentItem_FAC_CurrencyRate").Value = currencyRate
        bi.Properties("FinancialDocumentItem_AmountFAC").Value = amount + amountTax

        SetFinancialAccountSign(bi, tmpItemFAC_ID)

        ' This entry is always credit; its sign comes from SetSign below.
        bi.Properties("FinancialDocumentItem_AccountingSide_Dimension_ID").Value = WC.Finance.Dimensions.AccountingSideCredit.Id
        SetSign(bi)

        bi.Properties("FinancialDocumentItem_Amount").Value = amount + amountTax
        bi.Properties("FinancialDocumentItem_AmountBC").Value = amountBC + amountTaxBC
        bi.Properties("FinancialDocumentItem_AmountCC").Value = amountCC + amountTaxCC

        UpdateAmounts(bi, sumBC, sumCC)
        bi.Properties("FinancialDocumentItem_CancellationSign").Value = 1D

        bi.SaveAndCloseToDBScript(dbs)

        ' create accounting entry for
        ' Product
        ' Tax
        bi = doc.CreateItem(WC.Finance.Objects.AccountingEntry.Guid)

        bi.Properties("FinancialDocumentItem_FinancialDocument_ID").Value = New ResolveID(doc.UniqueId)
        bi.Properties("FinancialDocumentItem_Currency_ID").Value = currencyId
        bi.Properties("FinancialDocumentItem_Input_CurrencyRate").Value = inputCurrencyRate
        bi.Properties("FinancialDocumentItem_CurrencyRate").Value = currencyRate
        bi.Properties("FinancialDocumentItem_CC_Currency_ID").Value = documentCurrencyId
        bi.Properties("FinancialDocumentItem_CC_CurrencyRate").Value = documentCurrencyRate

        bi.Properties("FinancialDocumentItem_Project_ID").Value = expensesTable.GetValue(i, "Service_Project_ID")
        bi.Properties("FinancialDocumentItem_Personnel_ID").Value = personnelId
        bi.Properties("FinancialDocumentItem_BusinessUnit_Dimension_ID").Value = expensesTable.GetValue(i, "Expense_BusinessUnit_Dimension_ID")
        bi.Properties("FinancialDocumentItem_CostUnit_ID").Value = expensesTable.GetValue(i, "Expense_CostUnit_ID")
        bi.Properties("FinancialDocumentItem_ProfitCenter_Dimension_ID").Value = expensesTable.GetValue(i, "Expense_ProfitCenter_Dimension_ID")

        ' The tax code must be inclusive, because the display check below expects the tax to be
        ' added to the net amount.
        tmpItemFAC_ID = CLng(expensesTable.GetValue(i, "Expense_ExpenseItem_Taxcode_ID"))
        If Not Portal.Cache.GetItemBoolean(tmpItemFAC_ID, "[{Taxcode_IsInclusive}]") Then
            Throw New InvalidOperationException("Expence product tax should be inclusive")
        End If
        bi.Properties("FinancialDocumentItem_Taxcode_ID").Value = tmpItemFAC_ID

        tmpItemFAC_ID = CLng(expensesTable.GetValue(i, "Expense_ExpenseItem_FinancialAccount_ID"))
        ' The product account must be kept in company currency, which is why its FAC amount takes
        ' the CC amount.
        If Portal.Cache.GetItemID(tmpItemFAC_ID, "[{FinancialAccount_Currency_ID}]") <> documentCurrencyId Then
            Throw New InvalidOperationException("Expense product financial account currency should be the same as the company currency")
        End If

        bi.Properties("FinancialDocumentItem_FinancialAccount_ID").Value = tmpItemFAC_ID
        SetFinancialAccountSign(bi, tmpItemFAC_ID)
        bi.Properties("FinancialDocumentItem_FAC_Currency_ID").Value = documentCurrencyId
        bi.Properties("FinancialDocumentItem_FAC_CurrencyRate").Value = documentCurrencyRate

        ' A negative amount goes to credit and anything else to debit, so Math.Abs below can drop
        ' the sign.
        bi.Properties("FinancialDocumentItem_AccountingSide_Dimension_ID").Value = If(amount < 0, WC.Finance.Dimensions.AccountingSideCredit.Id, WC.Finance.Dimensions.AccountingSideDebit.Id)
        SetSign(bi)

        bi.Properties("FinancialDocumentItem_Amount").Value = Math.Abs(amount)
        bi.Properties("FinancialDocumentItem_AmountBC").Value = Math.Abs(amountBC)
        bi.Properties("FinancialDocumentItem_AmountCC").Value = Math.Abs(amountCC)
        bi.Properties("FinancialDocumentItem_AmountFAC").Value = Math.Abs(amountCC)

        bi.Properties("Runtime_AmountTax").Value = Math.Abs(amountTax)
        bi.Properties("Runtime_AmountTaxBC").Value = Math.Abs(amountTaxBC)
        bi.Properties("Runtime_AmountTaxCC").Value = Math.Abs(amountTaxCC)
        bi.Properties("Runtime_AmountTaxFAC").Value = Math.Abs(amountTaxCC)

        UpdateAmounts(bi, sumBC, sumCC)
        ' After UpdateAmounts the display amount is |amount| + |tax|. Example: -50.00 with tax
        ' -9.50 gives 59.50, and times sign -1 this must equal the stored -59.50.
        Dim numAmountDisplayed As Decimal = CDec(bi.Properties("FinancialDocumentItem_AmountDisplay").Value)
        Dim sign As Integer = If(amount <> 0, Math.Sign(amount), 1)
        Dim numCalculatedAmountDisplayed As Decimal = numAmountDisplayed * sign
        If numCalculatedAmountDisplayed <> amountDisplay Then
            Throw New InvalidOperationException($"Expense transaction has a wrong amount after tax calculation." & $" Expected [{amountDisplay:f2}], actual [{numAmountDisplayed:f2}]")
        End If

        bi.Properties("FinancialDocumentItem_CancellationSign").Value = 1D

        ' Saved only after the display check passes; the rounding entries that follow use the
        ' finished sums.
        bi.SaveAndCloseToDBScript(dbs)

        'create rounding entries
        createRoundingEntriesHelper.CreateRoundingEntries(documentCurrencyId, dbs, 0, doc.GUID, sumBC, sumCC, currencyId, companyId, expenseDate)

        ' Closed after the rounding entries; the expense is then flagged with the transfer id in
        ' the same script.
        doc.CloseToDBScript(dbs)

        ' Set Expense_FinancialTransfer_ID
        dbs.AddSQL("UPDATE terpExpenses SET Expense_FinancialTransfer_ID = " + CStr(financialTransferId) + " WHERE Expense_ID = " + CStr(expenseId))
    End Sub


#End Region

#End Region

End Class
End Namespace
