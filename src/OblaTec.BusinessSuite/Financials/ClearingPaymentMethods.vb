' Holds the shared checks and undo logic that clearing and payment variants build on, with each
' variant naming its document tables through a column prefix. Before clearing, callers validate
' the parameters, the booking period, the posting permission, document locks and the common tax
' code. GetClearingDate combines a requested date with the earliest date the subclass allows.
' Undoing a clearing first queries the whole chain of related documents and their financial
' transactions, then reopens or deletes the documents and deletes the financial transactions. All
' of those writes are queued in one transactional script that runs only at the end.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools
Imports Nortavex
Imports Nortavex.Business.Finance.Clearing
Imports Nortavex.Business.Finance.PostingPeriod

Namespace Financials
    Public MustInherit Class ClearingPaymentMethods
        ''' <summary>
        ''' Set once by the constructor and used for every query, item open and delete in this
        ''' class.
        ''' </summary>
        Private ReadOnly _Portal As Portal

        ''' <summary>
        ''' Subclasses return the lowest clearing date the given documents permit; the protected
        ''' overload taking a column name computes this as the latest document date.
        ''' </summary>
        Public MustOverride Function GetEarliestPossibleClearingDate(tbDocuments As Table) As DateTime

        Public Sub New(portal As Portal)
            _Portal = portal
        End Sub

        Protected ReadOnly Property Portal() As Portal
            Get
                Return _Portal
            End Get
        End Property

        ''' <summary>
        ''' Delegates to the application's start item, so placeholders in s1 are resolved the same
        ''' way as elsewhere in the application.
        ''' </summary>
        Protected Function ReplaceSQL(s1 As String, Optional SQLConform As Boolean = False, Optional FirstPlaceReplacements As IDictionary = Nothing, Optional UnresolvedAsException As Boolean = False) As String
            Return Portal.Application.StartItem.ReplaceSQL(s1, SQLConform, FirstPlaceReplacements, UnresolvedAsException)
        End Function

        ''' <summary>
        ''' A value of 0 is treated as undefined for the company, site, account and currency ids,
        ''' and at least one document id is required.
        ''' </summary>
        Protected Sub AssertParametersAreValid(parameters As ClearingParameters)
            If parameters Is Nothing Then Throw New ArgumentNullException("parameters")
            If parameters.CompanyId = 0 OrElse parameters.CompanySiteId = 0 Then
                Throw New ArgumentException("Company or site are not defined")
            End If
            If parameters.AccountId = 0 Then Throw New ArgumentException("Account is not defined")
            If parameters.CurrencyId = 0 Then Throw New ArgumentException("Currency is not defined")
            If Not parameters.DocumentIds.Any() Then Throw New ArgumentException("No documents to clear")
        End Sub

        ''' <summary>
        ''' Checks if a given list of document ids
        ''' is permitted for settlement/clearing by checking that they are not locked, and are not out of the booking period.
        ''' </summary>
        Public Sub AssertClearingAllowed(clearingDate As Date, companyId As Long, companySiteId As Long, documentIds As String, Optional ignoreLocks As Boolean = False)
            ' documentIds is a comma-separated list that is placed directly inside the SQL IN
            ' clause of the lock query below.
            If String.IsNullOrEmpty(documentIds) Then Throw New ArgumentNullException("Clearing requires a non-empty list of document ids")
            ' The booking period must be open before the ledger permission is checked, so a closed
            ' period is reported ahead of a missing permission.
            If Not OblaTec.BusinessSuite.Financials.Documents.OpeningDocument.IsBookingPeriodOpen(clearingDate, companyId, companySiteId) Then
                Throw New BW2CancelledException("OutOfBookingPeriod", Nothing)
            End If
            If Not ContainerFactory.GetItem(Of IPostingPeriodPermissionService)(Nothing).HasPermission(PostingPeriodPermissions.GeneralLedger, clearingDate, companyId, companySiteId) Then
                Throw New BW2CancelledException("NoBookingCauseOfLimitation", Nothing)
            End If
            ' Any lock held in any session on any listed document blocks clearing, but the message
            ' names only the user of the first row returned.
            If Not ignoreLocks Then
                Dim tblLocked = Portal.GetTable("SELECT ItemLock_Item_ID, Session_User_ID FROM tbw2ItemsLocks INNER JOIN tbw2Sessions ON ItemLock_Session_Guid = Session_Guid WHERE ItemLock_Item_ID IN ( " & documentIds & ")")
                If tblLocked.RowCount > 0 Then
                    Throw New BW2CancelledException(Portal.Translation.GetFieldCurrentCaption("DocumentLocked", Nothing) & " " &
                        Portal.Cache.GetItemTextMedium(CLng(tblLocked.GetValue(0, "Session_User_ID"))), Nothing)
                End If
            End If
        End Sub

        Public Sub AssertCommonTaxcodeId(commonTaxCodeId As Long?)
            ' Null or 0 means no common tax code, so nothing is checked.
            If commonTaxCodeId.HasValue AndAlso commonTaxCodeId.Value <> 0 Then
                Dim tblTaxcode = Portal.GetTable(String.Format("SELECT Taxcode_Percent, Taxcode_AcquisitionTax_Percent" & vbCrLf & "FROM terpTaxcodes" & vbCrLf & "WHERE Taxcode_ID = {0}", commonTaxCodeId.Value))
                Dim taxPercent As Decimal = CDec(tblTaxcode.GetValue(0, "Taxcode_Percent"))
                Dim acquisitionTaxPercent As Decimal = CDec(tblTaxcode.GetValue(0, "Taxcode_AcquisitionTax_Percent"))
                ' Both percentages must be zero; for example, a code with 0% tax but a nonzero
                ' acquisition tax percent is still rejected.
                If taxPercent <> 0 OrElse acquisitionTaxPercent <> 0 Then
                    Throw New BW2CancelledException(String.Format("Tax code {0} for settlement with open balance should have zero tax percent {1:f2} and acquisition tax percent {2:f2}", Portal.Cache.GetItemTextShort(commonTaxCodeId.Value), taxPercent, acquisitionTaxPercent), Nothing)
                End If
            End If
        End Sub

        ''' <summary>
        ''' For example, with documents dated the 5th and the 12th of a month the earliest date is
        ''' the 12th, so a requested 10th throws while a requested 14th is used. With no requested
        ''' date the 12th is returned, and the time of day is always dropped.
        ''' </summary>
        Protected Function GetClearingDate(parameterClearingDate As Date?, tbDocuments As Table) As Date
            Dim earliestPossibleClearingDate = GetEarliestPossibleClearingDate(tbDocuments)
            If parameterClearingDate.HasValue Then
                If (parameterClearingDate.Value < earliestPossibleClearingDate) Then
                    Throw New ArgumentException(String.Format("Wrong clearing date [{0:yyyy-MM-dd}]. The earliest possible date is {1:yyyy-MM-dd}", parameterClearingDate.Value, earliestPossibleClearingDate))
                End If
                earliestPossibleClearingDate = parameterClearingDate.Value
            End If
            Return earliestPossibleClearingDate.Date
        End Function

        ''' <summary>
        ''' The earliest possible clearing date is the latest document date, because clearing cannot
        ''' come before any of the documents it settles.
        ''' </summary>
        Protected Function GetEarliestPossibleClearingDate(tbDocuments As Table, documentDateColumnName As String) As Date
            If tbDocuments Is Nothing OrElse tbDocuments.RowCount = 0 Then Throw New ArgumentNullException("Retrieving earliest clearing date requires a non-empty table of documents")
            If Not tbDocuments.Columns.Exists(documentDateColumnName) Then
                Throw New ArgumentException("Retrieving earliest clearing dates table of documents passed as a parameter to include column " & documentDateColumnName)
            End If
            ' Starting at Date.MinValue ensures that the first row always replaces it.
            Dim earliestPossibleClearingDate As DateTime = Date.MinValue
            For idx As Integer = 0 To tbDocuments.RowCount - 1
                Dim documentDate = tbDocuments.GetValueAsDateTime(idx, documentDateColumnName)
                If earliestPossibleClearingDate < documentDate Then
                    earliestPossibleClearingDate = documentDate
                End If
            Next
            Return earliestPossibleClearingDate.Date
        End Function

        ''' <summary>
        ''' prefix selects the document table and column family; for a prefix X the columns are
        ''' XDocument_ID and so on. Documents whose BOID is in clearingGeneratedDocumentBoids are
        ''' marked deleted, and every other document in the chain is released again.
        ''' </summary>
        Protected Sub UndoClearingPaymentInternal(documentIds As IEnumerable(Of Long),
            prefix As String, clearingGroupGuid As String, clearingGeneratedDocumentBoids As HashSet(Of Long),
            setDocumentStatusToId As Long,
            documentWithInvoiceStatusGroupGuid As String, setInvoiceStatusToId As Long
        )
            Dim documentsToUndo As Table, financialTransactionsToDelete As Table
            '29237: to delete always within the context of all transactions in the related chain of documents
            Dim undoClearingTables = GetUndoClearingTables(prefix, documentIds, clearingGeneratedDocumentBoids)
            documentsToUndo = undoClearingTables.Item1
            financialTransactionsToDelete = undoClearingTables.Item2
            ' Every save and delete below is added to dbs and runs together at Execute, so an
            ' exception thrown before Execute leaves the database unchanged by this call.
            Using dbs = Portal.CreateTransactionalDBScript()
                'undo the clearing documents
                Dim deletedDocumentIds As New HashSet(Of Long)
                For idx As Integer = 0 To documentsToUndo.RowCount - 1
                    Dim documentId = CLng(documentsToUndo.GetValue(idx, prefix & "Document_ID"))
                    Dim documentBoID = CLng(documentsToUndo.GetValue(idx, prefix & "Document_BOID"))
                    Dim bi As BusinessItem = Nothing
                    Try
                        bi = Portal.OpenItem(documentId, documentBoID, BusinessItem.OpenStyle.OpenForWrite Or BusinessItem.OpenStyle.Normal)
                        ' Each document in the chain must belong to the clearing group and be in
                        ' Closed edit status; otherwise the whole undo is cancelled.
                        If Not bi.BusinessObject.IsInGroup(clearingGroupGuid) Then
                            Throw New BW2CancelledException("InvalidDocumentSelectionForUndoClearingPayment", Nothing)
                        End If
                        If CLng(bi.Properties(prefix & "Document_Edit_Status_Dimension_ID").Value) <> SalesPurchaseBase.DocumentEditStatus.ID.Closed Then
                            Throw New BW2CancelledException("InvalidDocumentSelectionForUndoClearingPayment", Nothing)
                        End If
                        bi.Properties(prefix & "Document_Status_Dimension_ID").ManagedValue = setDocumentStatusToId
                        bi.Properties(prefix & "Document_DatePayment").ManagedValue = Nothing
                        bi.Properties(prefix & "Document_DateClearing").ManagedValue = Nothing
                        If Not String.IsNullOrEmpty(documentWithInvoiceStatusGroupGuid) AndAlso bi.BusinessObject.IsInGroup(documentWithInvoiceStatusGroupGuid) Then
                            bi.Properties(prefix & "Document_Invoice_Status_Dimension_ID").ManagedValue = setInvoiceStatusToId
                        End If
                        ' Only generated documents that have a financial transfer are recorded in
                        ' deletedDocumentIds. The second loop depends on this set, which is why
                        ' this loop must run first.
                        If clearingGeneratedDocumentBoids.Contains(documentBoID) Then
                            If CLng(bi.Properties(prefix & "Document_FinancialTransfer_ID").Value) <> 0 Then
                                deletedDocumentIds.Add(documentId)
                            End If
                            bi.Properties(prefix & "Document_Edit_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.DocumentEditStatus.ID.Deleted
                            bi.Properties(prefix & "Document_DeleteReason").ManagedValue = Portal.Application.StartItem.GetCaptionByKey("UndoClearingPayment")
                            bi.Properties(prefix & "Document_DateDelete").ManagedValue = Date.Today
                            bi.Properties(prefix & "Document_Delete_User_ID").ManagedValue = Portal.User.ID
                        Else
                            bi.Properties(prefix & "Document_Edit_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.DocumentEditStatus.ID.Released
                        End If
                        ' The save goes into dbs instead of being written immediately, and the
                        ' Finally block closes the item even when a check above throws.
                        bi.SaveAndCloseToDBScript(dbs, False)
                    Finally
                        BusinessItem.CloseItemIfOpen(bi)
                    End Try
                Next
                'delete the financial documents
                For idx As Integer = 0 To financialTransactionsToDelete.RowCount - 1
                    Dim financialTransactionId = CLng(financialTransactionsToDelete.GetValue(idx, "FinancialDocument_ID"))
                    Dim financialTransactionBoId = CLng(financialTransactionsToDelete.GetValue(idx, "FinancialDocument_BOID"))
                    Dim originalDocumentId = CLng(financialTransactionsToDelete.GetValue(idx, "FinancialDocument_" & prefix & "Document_ID"))
                    ' Each financial document may be deleted only if its source document was
                    ' recorded above as a deleted generated document with a transfer.
                    If Not deletedDocumentIds.Contains(originalDocumentId) Then
                        Throw New InvalidOperationException(String.Format("Financial document to be deleted {0} refers to a document {1} that has not been deleted during this action", financialTransactionId, originalDocumentId))
                    End If
                    ' Cancellation documents, documents that have already been cancelled, and
                    ' documents not in Released status are refused.
                    If CBool(financialTransactionsToDelete.GetValue(idx, "FinancialDocument_Cancellation")) OrElse
                        CLng(financialTransactionsToDelete.GetValue(idx, "FinancialDocument_Cancellation_FinancialDocument_ID")) <> 0 OrElse
                        CLng(financialTransactionsToDelete.GetValue(idx, "FinancialDocument_Status_Dimension_ID")) <> Nortavex.Business.Constants.Finance.Dimensions.FinancialDocumentStatusReleased.Id Then
                        Throw New InvalidOperationException(String.Format("Financial document to be deleted {0} is either a cancellation document or has a wrong status", financialTransactionId, originalDocumentId))
                    End If
                    Dim deleteInfo = Portal.CreateDeleteInfo(Nothing)
                    ' This flag lets the delete proceed on transactions that would otherwise be
                    ' read-only after being transferred.
                    deleteInfo.CustomItem("IgnoreTransferredTransactionsReadOnly") = True
                    deleteInfo.DeleteItem(financialTransactionId, financialTransactionBoId)
                    Portal.PerformDeleteInfo(deleteInfo, dbs)
                Next
                dbs.Execute()
            End Using
        End Sub

        ''' <summary>
        ''' Runs the same queries as the undo, including the closed-period check, which can throw.
        ''' It returns True when at least one financial transaction would be deleted.
        ''' </summary>
        Protected Function GetUndoClearingPaymentHasDocumentsToDeleteInner(prefix As String, documentIds As IEnumerable(Of Long), clearingGeneratedDocumentBoids As HashSet(Of Long)) As Boolean
            Return GetUndoClearingTables(prefix, documentIds, clearingGeneratedDocumentBoids).Item2.RowCount > 0
        End Function

        ''' <summary>
        ''' The three selects run in one script in the order they are added. The second and third
        ''' refer to the first result set through the ForEach placeholder, so the first select must
        ''' be added before them.
        ''' </summary>
        Private Function GetUndoClearingTables(prefix As String, documentIds As IEnumerable(Of Long), clearingGeneratedDocumentBoids As HashSet(Of Long)) As (Documents As Table, FinancialTransactions As Table)
            Using dbs = Portal.CreateDBScript()
                Dim sb As New Text.StringBuilder
                ' retrieve all documents in the chain of documents
                sb.Append("SELECT ").Append(prefix).Append("Document_ID, ").Append(prefix).Append("Document_BOID FROM terp").Append(prefix).Append("Documents")
                ' The chain is every document that shares a DebtorRelationGuid with any of the
                ' given documents, so the undo also covers related documents that were not passed
                ' in.
                sb.Append(" WHERE ").Append(prefix).AppendLine("Document_DebtorRelationGuid IN (")
                sb.Append("SELECT ").Append(prefix).Append("Document_DebtorRelationGuid FROM terp").Append(prefix).Append("Documents WHERE ")
                sb.Append(prefix).Append("Document_ID IN (").Append(String.Join(",", documentIds)).AppendLine(")").Append(")")
                dbs.AddSelect("documentstoundoclose", ReplaceSQL(sb.ToString()))
                sb.Clear()
                ' Check whether document is in a closed account period
                sb.Append("SELECT ").Append(prefix).Append("Document_ID FROM terp").Append(prefix).Append("Documents WHERE ").Append(prefix).Append("Document_ID IN (")
                ' A chain document is in a closed period when a released original opening
                ' financial document of the same company, with closed accounting-period status,
                ' spans that document's date.
                sb.Append("[{ForEach.ResultSet.documentstoundoclose.").Append(prefix).Append("Document_ID}]) AND EXISTS (SELECT 1 FROM terpFinancialDocuments WHERE")
                sb.Append(" FinancialDocument_AccountingPeriod_Status_Dimension_ID = ").Append(Nortavex.Business.Constants.Finance.Dimensions.AccountingPeriodStatusClosed.Id)
                sb.Append(" AND FinancialDocument_BOID = ").Append(Nortavex.Business.Constants.Finance.Objects.OpeningDocument.Id)
                sb.Append(" AND FinancialDocument_Status_Dimension_ID = ").Append(Nortavex.Business.Constants.Finance.Dimensions.FinancialDocumentStatusReleased.Id)
                sb.Append(" AND FinancialDocument_Source_FinancialDocument_ID IS NULL")
                sb.Append(" AND FinancialDocument_Date <= ").Append(prefix).Append("Document_Date AND FinancialDocument_DateEnd >= ").Append(prefix).Append("Document_Date")
                sb.Append(" AND FinancialDocument_Company_ID = ").Append(prefix).Append("Document_Company_ID)")
                dbs.AddSelect("documentsinclosedperiod", ReplaceSQL(sb.ToString(), UnresolvedAsException:=False))
                sb.Clear()
                ' retrieve the financial transactions of documents of clearing generated boiids to delete
                sb.Append("SELECT FinancialDocument_ID, FinancialDocument_BOID, FinancialDocument_Cancellation, FinancialDocument_Cancellation_FinancialDocument_ID")
                sb.Append(", FinancialDocument_Status_Dimension_ID, FinancialDocument_").Append(prefix).Append("Document_ID")
                sb.Append(" FROM terpFinancialDocuments JOIN terp").Append(prefix).Append("Documents ON ")
                sb.Append(prefix).Append("Document_ID = FinancialDocument_").Append(prefix).Append("Document_ID WHERE ").Append(prefix).Append("Document_ID IN (")
                sb.Append("[{ForEach.ResultSet.documentstoundoclose.").Append(prefix).Append("Document_ID}]) AND ").Append(prefix).Append("Document_BOID IN (")
                sb.Append(String.Join(",", clearingGeneratedDocumentBoids)).Append(")")
                dbs.AddSelect("financialtransactionstodelete", ReplaceSQL(sb.ToString()))
                Dim result = dbs.Execute
                ' If any document in the chain falls in a closed period, the undo is cancelled
                ' before anything is changed.
                If result.GetTable("documentsinclosedperiod").RowCount > 0 Then
                    Throw New BW2CancelledException("DateInClosedPeriod", Nothing)
                End If
                Return (result.GetTable("documentstoundoclose"), result.GetTable("financialtransactionstodelete"))
            End Using
        End Function

    End Class
End Namespace
