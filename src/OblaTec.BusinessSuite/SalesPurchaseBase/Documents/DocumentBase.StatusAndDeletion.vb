' Handles sales and purchase documents: their edit-status changes, the global discount prompt,
' hierarchical WBS numbering of document lines, report language lookup, address refresh and
' logical deletion into the recycle bin. Each status setter writes the edit status dimension, then
' calls SetReadOnly and Save. Setting Editing first runs OnBeforeSetEditableStatus, which removes
' a released financial transfer before the document can be edited again. Deletion runs from
' OnDeleteItem through CheckDemandItems and AssertDeleteAllowed into DeleteToRecycleBin, which
' queues its writes and a server delete event into the DeleteInfo script. Validated IDs are kept
' in the ActionCallerInfo so that a multi-item delete checks the whole selection only once.
Imports OblaTec.BW2Browser.Forms

Imports System.Diagnostics
Imports System.ComponentModel
Imports Nortavex.Accounts.Search

Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.AppDomainTools
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Typing
Imports Nortavex.BW2Client.Extensions
Imports Nortavex.Business
Imports Nortavex.Business.Finance.PostingPeriod
Imports Nortavex.ContainerFactory
Imports Nortavex.Shared.Extensions
Namespace SalesPurchaseBase.Documents

    Partial Public MustInherit Class DocumentBase
        Inherits BusinessSuiteBase

        ''' <summary>
        ''' Overridable default: callers get 0 unless a derived document type overrides this.
        ''' </summary>
        Public Overridable Function GetPaymentPartReportId() As Long
            Return 0
        End Function

        ''' <summary>
        '''     copy document functionality
        ''' </summary>
        ''' <param name="documentGuid">guid of the initial document</param>
        ''' <param name="AccountID">DEB-ID for Sales or Purchase</param>
        ''' <param name="ProjectId">ProjectID from the initial document</param>
        ''' <param name="RecalculatePrices">recalculate the production cost</param>
        Public Overridable Sub CopyDocument(
            ByVal documentGuid As String,
            Optional ByVal AccountID As Long = 0,
            Optional ByVal ProjectId As Long = 0,
            Optional ByVal RecalculatePrices As Boolean = False)

        End Sub

        ''' <summary>
        ''' Decides which line BOIDs take part in WBS numbering: the listed sales and purchase line
        ''' types and BOID 0. Any other line gets an empty code in UpdateWBSCode and does not
        ''' advance its siblings' counter.
        ''' </summary>
        Public Shared Function IsWBSRelevant(portal As Portal, boid As Long) As Boolean
            If boid = Nortavex.Business.Constants.Sales.Objects.ProductLine.Id OrElse
                boid = Nortavex.Business.Constants.Sales.Objects.SubtotalLine.Id OrElse
                boid = Nortavex.Business.Constants.Sales.Objects.DocumentDiscountLine.Id OrElse
                boid = Nortavex.Business.Constants.Sales.Objects.SubtotalDiscountLine.Id OrElse
                boid = 0 OrElse
                boid = Nortavex.Business.Constants.Purchase.Objects.ProductLine.Id OrElse
                boid = Nortavex.Business.Constants.Purchase.Objects.SubtotalLine.Id Then
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Recursively gives each child of parentID a dotted code such as "2.1" or "2.1.3" and
        ''' passes an inherited include-in-sum flag down the tree. Call it with parentID 0 and an
        ''' empty parentWBS to number from the top level, so that top-level codes carry no dot.
        ''' </summary>
        Public Shared Sub UpdateWBSCode(portal As Portal, htt As HierarchicalTableTool, parentID As Long,
            parentWBS As String, TargetTable As Table, Prefix As String)

            ' The helper column is created on the first call so the parent lookup below always
            ' finds it; recursive calls see that it already exists.
            If Not TargetTable.Columns.Exists("InheritedIncludeInSum") Then
                TargetTable.Columns.Add("InheritedIncludeInSum", DataTypeEnum.tBoolean)
            End If

            Dim pChildren As Long(), tempCodeIndex As Integer, tempBOID As Long
            Dim code As String, tempIncludeInSum As Boolean, parentIncludeInSum As Boolean = True

            ' The top level has no parent row, so its flag starts True. Deeper levels read the
            ' value this method wrote for the parent one recursion step earlier.
            If parentID <> 0 Then
                parentIncludeInSum = CType(htt.LookupTableValue(TargetTable, parentID, "InheritedIncludeInSum"), Boolean)
            End If

            ' Siblings are numbered in the order this array returns them, so that order decides
            ' each line's code.
            pChildren = htt.CollectChildrenExclusive(New Long() {parentID})
            ' Counts only WBS-relevant siblings. For example, children [relevant, not relevant,
            ' relevant] under parent "2" get "2.1", "", "2.2".
            tempCodeIndex = 0
            For i As Integer = 0 To pChildren.GetUpperBound(0) Step 1
                code = ""
                tempBOID = htt.GetBOID(pChildren(i))
                If IsWBSRelevant(portal, tempBOID) Then
                    tempCodeIndex = tempCodeIndex + 1
                    If parentID = 0 Then
                        code = tempCodeIndex.ToString
                    Else
                        code = parentWBS + "." + tempCodeIndex.ToString
                    End If
                End If
                ' A non-relevant line gets an empty string written, which replaces any code it had
                ' before.
                htt.SetTableValue(TargetTable, pChildren(i), "BW2WBSCode", code)

                ' Once a parent resolves to False, every descendant also gets False, whatever its
                ' own column says.
                tempIncludeInSum = False
                If parentIncludeInSum Then

                    ' For sales lines the line's own IncludeInSum column decides. For any other
                    ' prefix, a line under a counted parent is always counted.
                    If String.Equals(Prefix, "sales", StringComparison.InvariantCultureIgnoreCase) Then
                        tempIncludeInSum = CType(htt.LookupTableValue(TargetTable, pChildren(i), Prefix + "DocumentItem_IncludeInSum"), Boolean)
                    Else
                        tempIncludeInSum = True
                    End If
                End If
                htt.SetTableValue(TargetTable, pChildren(i), "InheritedIncludeInSum", tempIncludeInSum)

                ' Recurses with this child's code as the parent WBS. A non-relevant child passes
                ' "", so its relevant children get codes such as ".1".
                UpdateWBSCode(portal, htt, pChildren(i), code, TargetTable, Prefix)
            Next
        End Sub

        ''' <summary>
        ''' Base default refuses deletion of a source document; derived types may override it.
        ''' </summary>
        Public Overridable Function CanDeleteSourceDocument(documentID As Long) As Boolean
            Return False
        End Function

        <CallableAction(CallableActionMode.None)>
        Public Overridable Sub AddDocumentItems()
            'Overwritten by offer and purchase order document items
        End Sub

        ''' <summary>
        '''     Opens a input box to allow the user to specify a global discount for the entire document.
        '''     The discount will be validated and set, but not stored at this time.
        ''' </summary>
        <CallableAction(CallableActionMode.None)>
        Public Sub SetGlobalDiscount()
            Dim Result As String
            Dim DiscountAmount As Decimal
            ' Nothing changes unless Lock succeeds; otherwise the method returns silently with no
            ' message.
            If Lock() Then
                DiscountAmount = Nothing
                ' The dialog is prefilled with the current discount and captioned with the object
                ' caption and the document number.
                Result = InputBox(Prefix + "Document_Discount", BusinessObject.CurrentCaption & " " & Properties(Prefix + "Document_Number").Value, BusinessObject.PictureKey, Properties(Prefix + "Document_Discount").Value, Nothing, False)
                ' A Nothing result leaves the discount property untouched.
                If Not Result Is Nothing Then
                    Result = Trim(Result)
                    ' Empty input clears the discount. Assigning Nothing to a Decimal gives 0, so
                    ' 0 is written.
                    If Result = String.Empty Then
                        DiscountAmount = Nothing
                    ElseIf Not IsNumeric(Result) Then
                        MsgBox("NotANumber", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
                        Exit Sub
                    Else
                        DiscountAmount = CType(Result, System.Decimal)
                        ' Bounds are inclusive: "0", "12.5" and "100" pass, while "-1" and
                        ' "100.01" are rejected without a change.
                        If DiscountAmount < Decimal.Zero OrElse DiscountAmount > 100 Then
                            MsgBox("ValueOutOfRange", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
                            Exit Sub
                        End If
                    End If
                    Properties(Prefix + "Document_Discount").ManagedValue = DiscountAmount
                End If
            End If
        End Sub

        ''' <summary>
        '''     Sets the edit status of the document to editing and saves it.
        ''' </summary>
        <CallableAction(CallableActionMode.None)>
        Public Sub SetEditStatus_Editing()
            ' If the transfer check throws, the status is not written and nothing is saved.
            Me.OnBeforeSetEditableStatus()
            ' Every status setter follows the same order: write the status, call SetReadOnly, then
            ' call Save.
            Properties(Prefix + "Document_Edit_Status_Dimension_ID").ManagedValue = DocumentEditStatus.ID.Editing
            SetReadOnly()
            Save()
        End Sub

        ''' <summary>
        '''     Sets the edit status of the document to released and saves it.
        ''' </summary>
        <CallableAction(CallableActionMode.None)>
        Public Sub SetEditStatus_Released()
            ' Unlike Editing, Released runs no pre-check hook before the status is written.
            Properties(Prefix + "Document_Edit_Status_Dimension_ID").ManagedValue = DocumentEditStatus.ID.Released
            SetReadOnly()
            Save()
        End Sub

        <CallableAction(CallableActionMode.None)>
        Public Sub SetEditStatus_Checking()
            ' Checking uses the same write, SetReadOnly and Save sequence with no hook.
            Properties(Prefix + "Document_Edit_Status_Dimension_ID").ManagedValue = DocumentEditStatus.ID.Checking
            SetReadOnly()
            Save()
        End Sub

        ''' <summary>
        '''     Sets the edit status of the document to delivering and saves it.
        ''' </summary>
        <CallableAction(CallableActionMode.None)>
        Public Sub SetEditStatus_Delivering()
            ' Delivering also runs no hook before the status is written.
            Properties(Prefix + "Document_Edit_Status_Dimension_ID").ManagedValue = DocumentEditStatus.ID.Delivering
            SetReadOnly()
            Save()
        End Sub

        <CallableAction(CallableActionMode.None)>
        Public Sub SetEditStatus_Closed()
            ' The hook runs before the status is written, so an override that throws stops the
            ' close before anything is saved.
            Me.OnBeforeSetClosedStatus()
            Properties(Prefix + "Document_Edit_Status_Dimension_ID").ManagedValue = DocumentEditStatus.ID.Closed
            SetReadOnly()
            Save()
        End Sub

        ''' <summary>
        '''     Sets the edit status of the current document to closed (can be overridden for other closing logic).
        ''' </summary>
        <CallableAction(CallableActionMode.None)>
        Public Overridable Sub SetEditStatus_ManuallyClosed()
            ' Unlike SetEditStatus_Closed, this does not call OnBeforeSetClosedStatus.
            Properties(Prefix + "Document_Edit_Status_Dimension_ID").ManagedValue = DocumentEditStatus.ID.ManuallyClosed
            SetReadOnly()
            Save()
        End Sub

        ''' <summary>
        ''' Returns the language number of the document for the key "Report_Language"
        ''' </summary>
        Protected Overrides Function OnGetObject(key As String) As Object

            ' Only this key is answered here; every other key goes to the base implementation.
            If key = "Report_Language" Then
                Return LanguageNumber
            End If

            Return MyBase.OnGetObject(key)

        End Function

        ''' <summary>
        ''' Reads the language dimension of the document and parses that dimension's name text as an
        ''' integer.
        ''' </summary>
        Public ReadOnly Property LanguageNumber As Integer
            <DebuggerStepThrough()>
            Get
                ' Stays 0 when no language is set or when any step fails.
                Dim result As Integer
                Try
                    Dim languageID As Long = CLng(Properties(Prefix + "Document_Language_Dimension_ID").Value)
                    ' Language ID 0 skips the cache lookup and leaves the result at 0.
                    If languageID <> 0 Then result = CType(portal.Cache.GetItemText(languageID, "[{Dimension_Name}]"), Integer)
                Catch
                End Try
                ' The empty Catch above turns any lookup or conversion failure into 0, so callers
                ' cannot tell a failure from an unset language.
                Return result
            End Get
        End Property

        <DebuggerStepThrough()>
        Public Function GetLanguageCulture() As Globalization.CultureInfo
            ' The culture comes from the user object for the language number, which may be 0.
            Return portal.User.GetLanguageCulture(LanguageNumber)
        End Function

        ''' <summary>
        ''' Runs before a document goes back to Editing. If a financial transfer exists, it
        ''' validates it, asks for confirmation and deletes it, and throws to stop the status change
        ''' when any step fails.
        ''' </summary>
        Protected Overridable Sub OnBeforeSetEditableStatus()
            ' The document must not be stored in a financial transfer document which has Cancellation = true or sChangeWithReference not empty
            ' this is either referenced in the terpFinancialDocument FinancialDocument_TRANSTREF2 = GUID
            ' or in the terpFinancialDocuments.FinancialDocument_cancellation = true
            ' Both may only occur once
            ' If not are referenced therefore we can reset the state
            Dim transferedFinancialDocumentId As Long = CLng(Properties(Prefix + "Document_FinancialTransfer_ID").Value)

            ' A transfer ID of 0 means the document was never transferred, so there is nothing to
            ' undo.
            If transferedFinancialDocumentId <> 0 Then
                ' The financial document is found by its back-reference to this document's ID, not
                ' by the stored transfer ID. Exactly one row must match.
                Dim tableFinancialDocument As Table = portal.GetTable("SELECT FinancialDocument_ID, FinancialDocument_BOID, FinancialDocument_Cancellation, FinancialDocument_Cancellation_FinancialDocument_ID, FinancialDocument_Status_Dimension_ID " &
                                                                      "FROM terpFinancialDocuments " &
                                                                      "WHERE FinancialDocument_" & Prefix & "Document_ID = " & ID)

                If tableFinancialDocument.RowCount <> 1 Then
                    Throw New InvalidOperationException($"Document {ID} has a reference to a financial transfer {transferedFinancialDocumentId}. Found {tableFinancialDocument.RowCount} matching financial documents instead of 1.")
                End If

                ' From here on, the ID read from the matched row is used, not the stored transfer
                ' ID.
                Dim transferedFinancialDocumentId2 As Long = CLng(tableFinancialDocument.GetValue(0, "FinancialDocument_ID"))

                ' Only a released document that is not a cancellation and has no cancellation
                ' counterpart may be removed; any other state aborts.
                If CBool(tableFinancialDocument.GetValue(0, "FinancialDocument_Cancellation")) OrElse
                    CLng(tableFinancialDocument.GetValue(0, "FinancialDocument_Cancellation_FinancialDocument_ID")) <> 0 OrElse
                    CLng(tableFinancialDocument.GetValue(0, "FinancialDocument_Status_Dimension_ID")) <> Financials.Documents.FinancialDocumentBase.FinancialDocumentStatus.ID.Released Then
                    Throw New InvalidOperationException($"Document {ID} has been transfered as a financial document {transferedFinancialDocumentId2}, which is either a cancellation document or has a wrong status")
                End If

                ' The confirmation appears only on the WinForms UI thread. In any other context
                ' the financial document is deleted without asking.
                If Application.OnWinFormsUIThread Then
                    Dim msgBoxResult As MessageBoxButton = MsgBox("TransferredDocumentEditWarning", GetCurrentCaption(),
                                                                  MessageBoxStyle.Exclamation, MessageBoxButtonStyle.YesNo, Nothing, "")

                    If msgBoxResult <> MessageBoxButton.Yes Then
                        ' Any answer other than Yes aborts before anything is deleted.
                        Throw New BW2CancelledByUserException("User cancelled", Nothing)
                    End If
                End If

                Try
                    Dim additionalParameters As New Hashtable
                    additionalParameters("IgnoreTransferredTransactionsReadOnly") = True
                    ' The financial document is deleted here, before the calling setter writes the
                    ' Editing status and saves.
                    portal.DeleteItem(transferedFinancialDocumentId2, CLng(tableFinancialDocument.GetValue(0, "FinancialDocument_BOID")), Nothing, additionalParameters)

                Catch ex As Exception
                    ' The message is a fixed caption plus one of three texts: the translated
                    ' exception message if it is a translation key, a permission caption for a
                    ' wrapped BW2SecurityException, or the raw message.
                    Dim cancelReason As String = GetCaptionByKey("TransferredDocumentDeleleFinancialTransactionFailed")
                    If Not String.IsNullOrEmpty(ex.Message) Then
                        If portal.Translation.ContainsTranslation(ex.Message, Nothing) Then
                            cancelReason &= GetCaptionByKey(ex.Message)
                        ElseIf TypeOf ex Is PelriVexException AndAlso ex.InnerException IsNot Nothing AndAlso
                            TypeOf ex.InnerException Is BW2SecurityException Then
                            cancelReason &= GetCaptionByKey("no delete permission")
                        Else
                            cancelReason &= ex.Message
                        End If
                    End If

                    If Application.OnWinFormsUIThread Then
                        MsgBox(cancelReason, "Prime", MessageBoxStyle.Critical, MessageBoxButtonStyle.OKOnly, Nothing, "")
                    End If

                    ' Every failure is rethrown as a cancellation, so the status setter stops
                    ' before writing the status.
                    Throw New BW2CancelledException(cancelReason, Nothing)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Empty in this base. It runs before Closed is written, so an override can prepare the
        ''' document or throw to stop closing.
        ''' </summary>
        Protected Overridable Sub OnBeforeSetClosedStatus()

        End Sub

        ''' <summary>
        ''' Called for each item of a multi-item delete. It shows at most one prompt, on the first
        ''' item, and stops every later item once Cancel has been chosen.
        ''' </summary>
        Public Shared Sub CheckDemandItems(portal As Portal, aci As ActionCallerInfo)
            ' Demand items in the two statuses resolved here are excluded from the count below.
            Dim statusIdOrdered As Long = portal.GetItemIDbyGUID("3409b078-df0f-4c31-9d4c-f1c82fb2a2df")
            Dim statusIdDeleted As Long = portal.GetItemIDbyGUID("6c90012a-72b5-49f7-a846-216ab5aea962")

            ' A Cancel stored by an earlier item of the same action aborts this item at once, with
            ' no new prompt.
            Dim cancelIfStatusNot0Reponse As MessageBoxButton = aci.MultiActionAnswer
            If cancelIfStatusNot0Reponse = MessageBoxButton.Cancel Then
                aci.MultiActionAnswer = MessageBoxButton.Cancel
                Throw New BW2CancelledException("User cancelled", Nothing)
            End If

            'Only on the first iteraion should the user be queried.
            If aci.IsFirst Then
                'Get the list of sales document Ids
                Dim salesDocumentIdsList As String = TextConverter.Join(aci.RelatedItemIDRange, ",")
                ' With no related IDs the check is skipped.
                If salesDocumentIdsList <> "" Then
                    ' Counts demand items of any selected sales document whose status is neither
                    ' of the two excluded ones.
                    Dim numOfOtherDemandItems As Integer = CInt(portal.GetSQLValue("SELECT COUNT(*) FROM terpProductsVariantsDemandsItems" &
                               " WHERE ProductVariantDemandItem_SalesDocument_ID IN (" & salesDocumentIdsList & ")" &
                                   " AND NOT ProductVariantDemandItem_Status_Dimension_ID IN (" & statusIdOrdered & ", " & statusIdDeleted & ")"))

                    ' If, for example, 3 such items exist, the user is warned. OK lets the delete
                    ' continue, and Cancel is stored so later items abort at the top.
                    If numOfOtherDemandItems <> 0 Then
                        Dim cancelIfStatusNot0 As MessageBoxButton = portal.Application.StartItem.MsgBox("DemandsNotDeletable", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OkCancel, Nothing, "")
                        If cancelIfStatusNot0 = MessageBoxButton.Cancel Then
                            aci.MultiActionAnswer = MessageBoxButton.Cancel
                            Throw New BW2CancelledException("User cancelled", Nothing)
                        End If
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' In order to delete a doc we need to delete the related items first. Otherwise, we would get referencial integrety violation.
        ''' Also, we need to preserve the data of the doc in the terpRecycleBin table, including DocDoc ref. Deleted docs are
        ''' not deleted from terpInternalInfos table, only their ref to the Owner doc is deleted. This orphan record is then
        ''' accessible from Recycle bin. Because, order is important in the db transactions, we collect all items in the underlying
        ''' DeleteInfo object, which will perform the delete in it own order. In this case, we insert the Recyble bin record, then the
        ''' item in terpTransactions, after that the items related to the doc (Document-Address, Document-Item), at the end we
        ''' update the ref from same doc to terpTransactions in order to get rid of the referential integrity violation.
        ''' </summary>
        Public Shared Sub OnDeleteItem(ItemID As Long, BOI As BusinessObjectInfo, DeleteInfo As DeleteInfo)

            'Make sure it does not delete it twice
            If DeleteInfo.IsDeletingUnchecked Then Return

            'Recyclebin or deleteLater is for 'logical deletion' and only the recyclebin object resets the check box for hard deleting
            'it's possible to have doubled calls - with/without unchecked bool - this is normal copied item flow and prevents no data flow
            If DeleteInfo.HardDelete Then Return

            'Check if the user made a decision (Yes, No, Yes to the rest) for this item ID before
            If DeleteInfo.IsForceDelete(ItemID) Then Return

            ' A BOI whose table list contains the sales documents table is treated as Sales; every
            ' other BOI is treated as Purchase.
            Dim prefix As String
            If InStr(BOI.Tables, "terpSalesDocuments") > 0 Then
                prefix = "Sales"
            Else
                prefix = "Purchase"
            End If

            ' This may be Nothing, in which case the single-item branch further down is used.
            Dim actionCaller = CType(DeleteInfo.CustomItem("ActionCallerInfo"), BusinessObjects.ActionCallerInfo)

            ' The demand-item check runs only for BOIs in this group and only when an action
            ' caller exists.
            If actionCaller IsNot Nothing AndAlso BOI.IsInGroup("3e614930-2f99-4164-a843-89f65ae2bd09") Then
                CheckDemandItems(DeleteInfo.Portal, actionCaller)
            End If

            Dim deleteReason As String

            ' With an action caller, the whole selection is validated in one query on the first
            ' item, and later items reuse that result.
            If actionCaller IsNot Nothing Then
                Dim salesPurchaseDocumentBaseDeleteValidatedIds = New List(Of Long)
                ' The list stored by an earlier item of the same action; the current ID must be in
                ' it.
                Dim validadedDocumentIds = CType(actionCaller.CustomData("SalesPurchaseDocumentBaseDeleteValidatedIds"), List(Of Long))
                If validadedDocumentIds IsNot Nothing Then
                    'IDs list has been already collected and validated
                    If Not validadedDocumentIds.Contains(ItemID) Then
                        'The list has been stored by preceding checks, but the ID is not present
                        Throw New InvalidOperationException($"Sales or purchase document id {ItemID} is not found in the list of validated ids, although the list is stored in the action info")
                    End If
                Else
                    'Either this is the first document (in a potentially big list of deleted items) or user has selected only one document to delete
                    If TypeOf actionCaller.CallingObject Is TreeGrid Then
                        ' For a grid caller, every selected ID is validated in one query, and the
                        ' current item must be among them.
                        Dim grid = CType(actionCaller.CallingObject, TreeGrid)
                        salesPurchaseDocumentBaseDeleteValidatedIds.AddRange(grid.GetSelectedIDs())
                        If Not salesPurchaseDocumentBaseDeleteValidatedIds.Contains(ItemID) Then
                            'The list has been stored by preceding checks, but the ID is not present
                            Throw New InvalidOperationException($"Sales or purchase document id {ItemID} is not found in the list of ids to check provided by the grid")
                        End If
                    Else
                        ' Any other caller validates only the current item.
                        salesPurchaseDocumentBaseDeleteValidatedIds.Add(ItemID)
                    End If
                End If

                ' The new list stays empty when a validated list was already stored, so the query
                ' runs only for the first item.
                If salesPurchaseDocumentBaseDeleteValidatedIds.Count > 0 Then
                    'There are ids to check
                    Dim errorKey = AssertDeleteAllowed(prefix, BOI, salesPurchaseDocumentBaseDeleteValidatedIds.ToArray())
                    If errorKey IsNot Nothing Then
                        ' Cancel is stored on the caller so the rest of the multi-action sees it,
                        ' and this item throws with the caption key.
                        actionCaller.MultiActionAnswer = MessageBoxButton.Cancel
                        Throw New BW2CancelledException(errorKey, Nothing)
                    End If

                    ' Stored only after the checks pass, so later items find their IDs and skip
                    ' the query.
                    actionCaller.CustomData("SalesPurchaseDocumentBaseDeleteValidatedIds") = salesPurchaseDocumentBaseDeleteValidatedIds
                End If
            Else
                ' Without a caller, only this item is checked, and any refusal is shown directly
                ' in a message box.
                Dim errorKey = AssertDeleteAllowed(prefix, BOI, New Long() {ItemID})
                If errorKey IsNot Nothing Then
                    DeleteInfo.Portal.Application.StartItem.MsgBox(errorKey, "Prime", MessageBoxStyle.Critical, MessageBoxButtonStyle.OKOnly, Nothing, "")
                    Throw New BW2CancelledException("User cancelled", Nothing)
                End If
            End If

            ' First we gather all required information and then delete them all regardless of the "true"
            deleteReason = DeleteInfo.GetDeleteReason() 'It will open the msgBox here.
            ' Marks this item in DeleteInfo as going to the recycle bin.
            DeleteInfo.CustomItem("RecyleBin." & ItemID) = True

            ' DeleteLater hands the row deletion to DeleteInfo's own ordering. DeleteToRecycleBin
            ' only adds writes to the shared script, although its reads run immediately.
            DeleteInfo.DeleteLater(ItemID, BOI.ID)
            DeleteToRecycleBin(prefix, ItemID, BOI.ID, DeleteInfo.Portal.User.ID, deleteReason, DeleteInfo.AdditionalDBScript, DeleteInfo.Portal)

        End Sub
        ''' <summary>
        ''' Checks whether the documents may be deleted
        ''' </summary>
        ''' <param name="prefix">'Sales' or 'Purchase'</param>
        ''' <param name="boi">Sales or purchase document business object info</param>
        ''' <param name="idsToCheck">Ids to check</param>
        ''' <returns>The caption key of the reason why deleting is not allowed, or Nothing</returns>
        Private Shared Function AssertDeleteAllowed(prefix As String, boi As BusinessObjectInfo, idsToCheck() As Long) As String
            ' Returns Nothing when deletion is allowed, otherwise the caption key for the first
            ' check that failed.
            Dim errorKey As String = Nothing

            ' An empty ID array throws instead of returning a key.
            If idsToCheck.Count() = 0 Then
                Throw New BW2CancelledException("Failed to check, if documents can be deleted. At least one document should be selected", Nothing)
            End If

            ' The shared query prefix ends in "AND ", so each check below appends exactly one
            ' condition.
            Dim sqlPrefix As String = "SELECT 1 FROM terp" & prefix & "Documents WHERE " & prefix & "Document_ID IN (" & String.Join(",", idsToCheck) & ") AND "

            ' Fetches date, company and site for each document, for the posting-period check at
            ' the end.
            Dim additionalScriptText As String = $"SELECT {prefix}Document_Date, {prefix}Document_Company_ID, {prefix}Document_CompanySite_ID
FROM terp{prefix}Documents
WHERE {prefix}Document_ID IN ({String.Join(",", idsToCheck)})"

            Dim postingPeriodPermissions As PostingPeriodPermissions = Nothing
            ' Sales debtor documents use debtor permissions, and any BOI in the creditor group
            ' uses creditor permissions. For every other BOI the fifth query text is emptied.
            If "Sales".Equals(prefix, StringComparison.InvariantCultureIgnoreCase) AndAlso Nortavex.Business.Constants.Sales.Groups.DebtorDocuments.IsMember(boi.ID) Then
                postingPeriodPermissions = PostingPeriodPermissions.Debtors
            ElseIf Nortavex.Business.Constants.Purchase.Groups.CreditorDocuments.IsMember(boi.ID) Then
                postingPeriodPermissions = PostingPeriodPermissions.Creditors
            Else
                additionalScriptText = String.Empty
            End If

            ' All five queries run in one call, and the result indexes follow this argument order.
            Dim tables = boi.Portal.GetTablesNoCacheUpdate(
            sqlPrefix + prefix + "Document_Edit_Status_Dimension_ID = " & DocumentEditStatus.ID.Closed,
            sqlPrefix + "EXISTS (SELECT 1 FROM terpCompanies WHERE Company_Active = 0 AND Company_ID = " & prefix & "Document_Company_ID)",
            sqlPrefix + prefix + "Document_FinancialTransfer_ID IS NOT NULL",
            "SELECT 1 FROM terpFinancialStatementsItemsRelations WHERE FinancialStatementItemRelation_" & prefix & "Document_ID IN (" & String.Join(",", idsToCheck) & ") ",
            additionalScriptText)

            ' The first failing check wins, in this order: closed, inactive company, transferred,
            ' then linked to a financial statement.
            If tables(0).RowCount > 0 Then
                errorKey = "CompletedDocumentsSelected"
            ElseIf tables(1).RowCount > 0 Then
                errorKey = "SalesPurchaseDocumentInactiveCompany"
            ElseIf tables(2).RowCount > 0 Then
                errorKey = "TransferredDocumentsSelected"
            ElseIf tables(3).RowCount > 0 Then
                errorKey = "LinkedToFinancialStatementDocumentsSelected"
            End If
            ' The posting-period check runs last, so its key replaces any key set above.
            If postingPeriodPermissions <> Nothing AndAlso tables(4) IsNot Nothing Then
                Dim postingPeriodPermissionsService As IPostingPeriodPermissionService = Nortavex.ContainerFactory.GetItem(Of IPostingPeriodPermissionService)(Nothing)

                ' One document dated in a period without permission is enough. For example, one
                ' out of three selected documents triggers the error.
                Dim isPeriodClosed = tables(4).GetTableRows().Any(
                Function(row)
                    Return Not postingPeriodPermissionsService.HasPermission(postingPeriodPermissions, CDate(row($"{prefix}Document_Date")), CLng(row($"{prefix}Document_Company_ID")), CInt(row($"{prefix}Document_CompanySite_ID")))
                End Function)

                If isPeriodClosed Then
                    errorKey = "NoBookingCauseOfLimitation"
                End If
            End If
            Return errorKey
        End Function

        ''' <summary>
        ''' Copy the doc data to the Recycle bin table, and clean the detail data from the doc detail tables.
        ''' </summary>
        Private Shared Sub DeleteToRecycleBin(Prefix As String, itemId As Long, itemBoid As Long, userId As Long,
            reason As String, dbs As DBScript, p As Portal)

            'This because text value for status.deleted changes from one company to another
            Dim txt As String = "UPDATE terp" & Prefix & "Documents SET "
            ' Writes the fixed Deleted status ID; the explaining comment above refers to its text
            ' changing between companies.
            txt &= Prefix & "Document_Edit_Status_Dimension_ID=" & DocumentEditStatus.ID.Deleted
            ' Single quotes are doubled, so a reason such as "it's wrong" keeps its quote inside
            ' the SQL literal.
            txt &= "," & Prefix & "Document_DeleteReason='" & reason.Trim.Replace("'", "''") & "'"
            ' The delete date is today's date, rendered as a timestamp literal.
            txt &= "," & Prefix & "Document_DateDelete=" & BusinessProperty.GetTimeStamp(Date.Today, DateFormat.ShortDate)
            txt &= "," & Prefix & "Document_Delete_User_ID=" & userId
            txt &= " WHERE " & Prefix & "Document_ID=" & itemId & " AND "
            ' Closed documents are excluded in the SQL as well, so the update leaves them
            ' unchanged.
            txt &= Prefix & "Document_Edit_Status_Dimension_ID <> " & DocumentEditStatus.ID.Closed
            dbs.AddSQL(txt)

            ' Quantity updates and clearing of source references apply only to sales documents.
            If String.Equals(Prefix, "sales", StringComparison.InvariantCultureIgnoreCase) Then

                'update quantities		
                Dim LineTable = p.GetTableNoCacheUpdate(
                    $"SELECT SalesDocumentItem_ID FROM terpSalesDocumentsItems WHERE SalesDocumentItem_SalesDocument_ID={itemId} AND SalesDocumentItem_BOID IN ({SalesPurchaseDocumentsItems.BOID(Prefix)})")
                ' One quantity update is queued for each line whose BOID is in the item BOID list,
                ' using the document code of this BOID.
                For iLP As Integer = 0 To LineTable.RowCount - 1
                    Items.ProductBase.UpdateQuantity(dbs, Prefix, SalesPurchaseDocuments.DocumentCode(itemBoid), CStr(LineTable.GetValue(iLP, 0)), True)
                Next

                'remove source references
                Dim updateSQL As String = $"UPDATE terp{Prefix}DocumentsItems
SET {Prefix}DocumentItem_SourceAbo_{Prefix}DocumentItem_ID = NULL
, {Prefix}DocumentItem_SourceOffer_{Prefix}DocumentItem_ID = NULL
, {Prefix}DocumentItem_SourceOrder_{Prefix}DocumentItem_ID = NULL
, {Prefix}DocumentItem_SourceDeliveryNote_{Prefix}DocumentItem_ID = NULL 
, {Prefix}DocumentItem_SourceRental_{Prefix}DocumentItem_ID = NULL
FROM terp{Prefix}DocumentsItems
JOIN terp{Prefix}Documents ON {Prefix}DocumentItem_{Prefix}Document_ID = {Prefix}Document_ID
WHERE {Prefix}Document_ID = {itemId}
AND {Prefix}Document_Edit_Status_Dimension_ID <> " & DocumentEditStatus.ID.Closed
                ' Clears the source links held by this document's own items. A closed document is
                ' again left untouched.
                dbs.AddSQL(updateSQL)
            End If

            'Delete demand items
            If p.IsBOIDInGroup(itemBoid, "3e614930-2f99-4164-a843-89f65ae2bd09") Then
                ' Demand items are updated only for BOIs in this group.
                Dim dateStr As String = BusinessProperty.GetTimeStamp(Date.Today, DateFormat.ShortDate)
                Dim reasonStr As String = p.Application.StartItem.GetCaptionByKey("OrderPositionDeleted")
                Dim statusIdOrdered = p.Application.StartItem.Portal.GetItemIDbyGUID("3409b078-df0f-4c31-9d4c-f1c82fb2a2df")
                Dim statusIdDeleted = p.Application.StartItem.Portal.GetItemIDbyGUID("6c90012a-72b5-49f7-a846-216ab5aea962")

                Dim updateSQL2 As String = "UPDATE terpProductsVariantsDemandsItems SET "
                ' Only demand items of this document that are in the ordered status are marked
                ' deleted, with a fixed caption as the reason.
                updateSQL2 &= "ProductVariantDemandItem_Status_Dimension_ID=" & statusIdDeleted
                updateSQL2 &= ", ProductVariantDemandItem_DeleteReason='" & reasonStr.Trim.Replace("'", "''") & "'"
                updateSQL2 &= ", ProductVariantDemandItem_DateDelete=" & dateStr
                updateSQL2 &= ", ProductVariantDemandItem_Delete_User_ID=" & userId
                updateSQL2 &= " WHERE ProductVariantDemandItem_SalesDocument_ID=" & itemId &
                                 " AND ProductVariantDemandItem_Status_Dimension_ID=" & statusIdOrdered
                dbs.AddSQL(updateSQL2)
            End If

            ' For a purchase invoice, the script looks up an expense report that references it and
            ' runs the expense-report hook only when one is found.
            If itemBoid = Nortavex.Business.Constants.Purchase.Objects.Invoice.Id Then
                dbs.AddSelect("expensereport", "SELECT ExpenseReport_ID FROM terpExpensesReports WHERE ExpenseReport_Reimbursement_PurchaseDocument_ID = " & itemId)
                dbs.AddIf(DBCondition.NonEmpty, "expensereport")
                ' The placeholder is filled from the "expensereport" result set when the script
                ' runs, not now.
                Services.ExpenseReport.OnDeleteCreditorInvoice(dbs, "[{ResultSet.expensereport.ExpenseReport_ID}]")
                dbs.AddEndIf()
            End If

            ' The event's detail data is collected now, before any of the queued writes run.
            Dim sse As New ServerEventInfo(
                ServerEventEnum.DeleteEvent, itemId, itemBoid, userId, Long.MaxValue, String.Empty, String.Empty) With {.DataDictionary = GetItemAssignmentEventDetailsOnDelete(p, itemId, itemBoid)}
            ' The event is added to the same script, so it is sent with the queued delete writes.
            p.PostServerEvent(dbs, sse, ServerEventContext.TargetType.All)
        End Sub

        Public Shared Sub OnPostServerDeleteEvent(se As OblaTec.BW2Browser.BusinessObjects.BusinessItem.PostServerEventStructure)
            ' Marks the delete event as a recycle-bin deletion before the base class handler runs.
            se.DataDictionary(ItemDeletedFromRecycleBinEventKey) = "1"
            ReflectionInfo.InvokeBaseClass()
        End Sub

        Public Sub SetAddressDocumentTo(p As BusinessProperty, CurrentPropertyPostfix As String)

            Dim PostfixAddressingTo As String = String.Empty

            ' Removes the prefix and the given postfix from the property name. For example, with
            ' prefix "Sales", "SalesDocument_Account_ID" and postfix "_Account_ID" give
            ' "Document".
            PostfixAddressingTo = p.Name.Replace(Prefix, "").Replace(CurrentPropertyPostfix, "")
            SetAddressDocumentTo(PostfixAddressingTo)

            ' A change of company site also refreshes the copy-to, invoice and delivery-note
            ' addresses.
            If p.Name = Prefix + "Document_CompanySite_ID" Then
                SetAddressDocumentTo("Document_AddressDocumentCopyTo")
                SetAddressDocumentTo("Document_AddressInvoiceTo")
                SetAddressDocumentTo("Document_AddressDeliveryNoteTo")
            End If
        End Sub

        Private Sub SetAddressDocumentTo(PropAddressToPostfix As String)

            Dim PropAddressToLongName As String = Prefix + PropAddressToPostfix
            ' The postfix "Document" maps to Prefix + "Document_AddressDocumentTo". Other
            ' postfixes are used as given, for example "Document_AddressInvoiceTo" becomes
            ' "SalesDocument_AddressInvoiceTo".
            Dim IsBaseDocumentAddressTo As Boolean = String.Equals("Document", PropAddressToPostfix, StringComparison.InvariantCultureIgnoreCase)

            If IsBaseDocumentAddressTo Then
                PropAddressToLongName = Prefix & PropAddressToPostfix & "_AddressDocumentTo"
            End If

            ' A missing or read-only address property is left unchanged.
            If Properties.Exists(PropAddressToLongName) AndAlso Not Properties(PropAddressToLongName).ReadOnly Then

                Dim pAddressTo As BusinessProperty = Properties(PropAddressToLongName) 'Adresse
                Dim AccountId As Long = GetAccountIdForSetAddressDocumentTo(PropAddressToPostfix)

                'document address wird geleert
                If AccountId = 0 Then
                    ' With no account, the address text is cleared.
                    pAddressTo.ManagedValue = String.Empty
                Else
                    Dim AccountContactId As Long = GetAccountContactIdForSetAddressDocumentTo(PropAddressToPostfix)
                    ' The address is built from the account, its contact and the current company
                    ' site.
                    pAddressTo.ManagedValue = Me.GetMailingAddress(AccountId, AccountContactId, CompanySiteId)
                    If IsBaseDocumentAddressTo Then
                        ' For the main document address only, a non-empty default recipient
                        ' address replaces the built one.
                        Dim defaultRecipientMailingAddress = GetDefaultRecipientMailingAddress()
                        If Not String.IsNullOrEmpty(defaultRecipientMailingAddress) Then
                            pAddressTo.ManagedValue = defaultRecipientMailingAddress
                        End If
                    End If
                End If
            End If
        End Sub

    End Class
End Namespace
