' Implements a financial document that can be edited while its status is "in process" and becomes
' read-only once released. To change a released document, the user works on an edit copy;
' releasing that copy moves its header fields, entries and links back onto the source document and
' then deletes the copy. Menu clicks and hotkeys lead into SetStatusReleased, SetStatusInProcess
' and CopyAndEdit, which use CopyItem to clone the header and its accounting entries in one
' transactional script. Saving is guarded by posting-period and active-company checks in
' OnBeforeSave and by marked database checks added in OnSaveInternal; callers turn those marks
' into messages. The shared OnDeleteItem runs several block checks, then moves the document to a
' recycle bin by status and detaches related records.
Imports System
Imports System.Collections
Imports System.Reflection
Imports System.Windows.Forms
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports System.Linq
Imports OblaTec.BW2Browser.Database
Imports Microsoft.VisualBasic
Imports OblaTec.BW2Global
Imports System.Collections.Generic
Imports OblaTec.BW2Browser
Imports Nortavex
Imports Nortavex.Business
Imports Nortavex.Business.Taxes
Imports Nortavex.Business.Finance.PostingPeriod
Imports Nortavex.ObjectModel
Imports System.ComponentModel
Imports Nortavex.BW2Client.Extensions
Imports PostingPeriodPermissions = Nortavex.Business.Finance.PostingPeriod.PostingPeriodPermissions

Namespace Financials.Documents

    ''' <summary>
    ''' Business item base for financial documents; it also serves as an attachment parent and as an
    ''' accounting source document, identified by its number and document date.
    ''' </summary>
    Public Class FinancialDocumentBase
        Inherits FinancialsBase
        Implements BusinessSuite.Documents.IAttachmentAccountingSourceDocument, IAttachmentParent

#Region "Members"

        ''' <summary>
        ''' True only while OnMenuItemClick is running a menu action; OnPropertyValidate skips its
        ''' provisional-flag check while this is set, so copying or releasing values is not
        ''' interrupted by that prompt.
        ''' </summary>
        Protected m_OnCopying As Boolean = False
        ''' <summary>
        ''' Set while a release runs from OnCheckForSave or SaveReleased, so OnCheckForSave skips
        ''' its save/discard prompt during that release; it is reset in Finally blocks so a failed
        ''' release cannot leave it stuck.
        ''' </summary>
        Protected m_saving As Boolean = False
        ''' <summary>
        ''' Result flag of the last SetStatusReleased call: reset to False at its start and set to
        ''' True only after the release fully completes; OnCheckForSave and the Ctrl+N handler read
        ''' it afterwards.
        ''' </summary>
        Protected m_CouldSave As Boolean = False
        ''' <summary>
        ''' Accounting periods of the current company, built in OnCreate and rebuilt whenever the
        ''' company changes; OnFillToolBar uses it to disable Edit for documents dated in a closed
        ''' period.
        ''' </summary>
        Protected m_CompanyAccountingPeriods As AccountingPeriods

        Protected ReadOnly Property DocumentDate As DateTime
            Get
                Return Me.Properties("FinancialDocument_Date").ValueAsDateTime
            End Get
        End Property

        Protected ReadOnly Property CompanyId As Long
            Get
                Return Me.Properties("FinancialDocument_Company_ID").ValueAsInt64
            End Get
        End Property

        Protected ReadOnly Property CompanySiteId As Long
            Get
                Return Me.Properties("FinancialDocument_CompanySite_ID").ValueAsInt64
            End Get
        End Property

        ''' <summary>
        ''' The attachment identity combines the item ID, the business object ID and the item GUID,
        ''' so documents with the same ID under different business objects stay distinct.
        ''' </summary>
        Private ReadOnly Property IAttachmentParent_UniqueId As ItemUniqueId Implements IAttachmentParent.UniqueId
            Get
                Return New ItemUniqueId(ID, BusinessObject.ID, GUID)
            End Get
        End Property

        Private ReadOnly Property IAttachmentParent_BusinessItem As BusinessItem Implements IAttachmentParent.BusinessItem
            Get
                Return Me
            End Get
        End Property

#End Region

        ''' <summary>
        ''' The summary is the document number read as an integer and turned into text; for example,
        ''' number 1042 gives "1042".
        ''' </summary>
        Public ReadOnly Property Summary As String Implements BusinessSuite.Documents.IAttachmentAccountingSourceDocument.Summary
            Get
                Return Properties("FinancialDocument_Number").ValueAsInt32.ToString()
            End Get
        End Property

        Private ReadOnly Property IAttachmentAccountingSourceDocument_DocumentDate As DateTime Implements BusinessSuite.Documents.IAttachmentAccountingSourceDocument.DocumentDate
            Get
                Return DocumentDate
            End Get
        End Property

        ''' <summary>
        ''' Resolved from the container on every access rather than cached, so each permission check
        ''' uses whatever service is registered at that moment.
        ''' </summary>
        Protected ReadOnly Property PostingPeriodPermissionService As IPostingPeriodPermissionService
            Get
                Return ContainerFactory.GetItem(Of IPostingPeriodPermissionService)(Nothing)
            End Get
        End Property

#Region "Events"

        ''' <summary>
        ''' The menu keys registered here are looked up later by SetReadOnly, OnFillToolBar and
        ''' OnMenuItemClick. The accounting periods are built from the company known when the item
        ''' is created, and the company is rebuilt in OnPropertyChanged.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            m_CompanyAccountingPeriods = New AccountingPeriods(CompanyId)
            Me.Menus.Add("MySaveAndClose", "SaveAndClose", "GenSaveClose", "")
            Me.Menus.Add("SaveAndNew_local", "SaveAndNew", "GenSaveNew", "TTTSaveAndNew")
            Me.Menus.Add("Edit", "Edit", "item_edit", "")
            Me.Menus.Add("CopyAndEdit", "CopyItem", "copy", "")
            MyBase.OnCreate()
            Me.TaxCalculator = ContainerFactory.GetItem(Of ITaxCalculator)(Nothing)

            ' Runtime-only flag that starts as False for normally created documents; CopyItem sets
            ' it to True on the copies it produces.
            Me.Properties.Add("Runtime_IsGeneratedByCopyItem", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Nothing, 0).Value = False

            ' A company must be active and allowed for the Financials role. A site must belong to
            ' the selected company (or any site if no company is set yet), must be allowed for
            ' that role, and must belong to an active company.
            Me.Properties("FinancialDocument_Company_ID").UserValidationRuleSQL = "([{SQLTemplate.Company.WhereAllowROLE(ROLE=Financials)}]) AND Company_Active = 1"
            Me.Properties("FinancialDocument_CompanySite_ID").UserValidationRuleSQL = "([{FinancialDocument_Company_ID}]=0 OR CompanySite_Company_ID=[{FinancialDocument_Company_ID}]) AND [{SQLTemplate.CompanySite.WhereAllowROLE(ROLE=Financials)}] AND EXISTS (SELECT 1 FROM terpCompanies WHERE Company_Active = 1 AND Company_ID = CompanySite_Company_ID)"
            ' Reserves a number only for new documents; see SetAutoNumber.
            SetAutoNumber()
        End Sub

        ''' <summary>
        ''' Prompts only for in-process documents that are either edit copies (source ID set) or
        ''' already saved; a brand-new unsaved document goes straight to the base check.
        ''' </summary>
        Protected Overrides Sub OnCheckForSave(ByRef DontSave As Boolean, ByRef Cancel As Boolean)
            If Not m_saving Then
                If CLng(Me.Properties("FinancialDocument_Status_Dimension_ID").Value) = FinancialDocumentStatus.ID.InProcess Then
                    If CLng(Me.Properties("FinancialDocument_Source_FinancialDocument_ID").Value) <> 0 OrElse Me.ID <> 0 Then
                        Dim result As MessageBoxButton

                        ' CanSave decides whether a Save choice is offered at all; if it returns
                        ' False, the user can only discard or cancel.
                        If CanSave() Then
                            result = Me.MsgBox("SaveDiscardChangesCancel", "Save", MessageBoxStyle.Question, MessageBoxButtonStyle.YesNoCancel, Nothing, "Save;DiscardChanges;Cancel")
                        Else
                            result = Me.MsgBox("DiscardChangesCancel", "Prime", MessageBoxStyle.Question, MessageBoxButtonStyle.OKCancel, Nothing, "DiscardChanges;Cancel")
                        End If
                        Select Case result

                            ' Save means release. If the release did not complete, throwing aborts
                            ' the close; SetStatusReleased has already shown the reason, so no
                            ' message is added here.
                            Case MessageBoxButton.Yes
                                m_saving = True
                                Try
                                    SetStatusReleased()
                                    If Not m_CouldSave Then
                                        Throw New Exception("Operation cancelled") '  message set at lower level
                                    End If
                                Finally
                                    m_saving = False
                                End Try
                                ' The release saved the document itself, so the normal save must
                                ' not run again.
                                DontSave = True

                            Case MessageBoxButton.No, MessageBoxButton.OK

                                ' The ID, business object and portal are captured before Close, so
                                ' they are still available to delete the edit copy afterwards.
                                Dim itemId As Long = Me.ID

                                Dim companyBoi As BusinessObjectInfo = Me.BusinessObject
                                Dim itemPortal As Portal = Me.Portal
                                Dim isEditCopy As Boolean = CLng(Me.Properties("FinancialDocument_Source_FinancialDocument_ID").Value) <> 0
                                ' Discarding an edit copy removes its row once it has closed,
                                ' leaving the released source document as the only version; a
                                ' discarded original is just closed.
                                If Me.Close() AndAlso isEditCopy Then
                                    itemPortal.DeleteItem(itemId, companyBoi, Nothing, Nothing)
                                End If
                                DontSave = True

                            ' Cancel aborts the whole close via the cancelled exception, so the
                            ' document stays open with its changes.
                            Case MessageBoxButton.Cancel
                                Throw New BW2CancelledException("UserCancelled", Nothing)

                        End Select
                    End If
                End If
            End If
            ' Runs after any choice that did not throw, with DontSave already set when the prompt
            ' handled saving.
            MyBase.OnCheckForSave(DontSave, Cancel)
        End Sub

        ''' <summary>
        ''' The posting-period permission for the general ledger is checked against the current
        ''' date, company and site; a document the user may not book is rejected before anything is
        ''' written.
        ''' </summary>
        Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
            If Cancel = False Then
                If Not PostingPeriodPermissionService.HasPermission(PostingPeriodPermissions.GeneralLedger, DocumentDate, CompanyId, CompanySiteId) Then
                    Throw New BW2CancelledException("NoBookingCauseOfLimitation", Nothing)
                End If
                ' For a saved document whose date, company or site changed, the original values
                ' are checked as well. For example, moving a document from a locked March date to
                ' an open April date still fails, because the March booking would be altered.
                If Me.ID <> 0 Then
                    If Me.Properties("FinancialDocument_Date").HasChanged OrElse Me.Properties("FinancialDocument_Company_ID").HasChanged OrElse Me.Properties("FinancialDocument_CompanySite_ID").HasChanged Then
                        Dim oldDate As Date = CDate(Properties("FinancialDocument_Date").OriginalValue)
                        Dim OldCompany As Long = CLng(Properties("FinancialDocument_Company_ID").OriginalValue)
                        Dim oldCompanySite As Long = CLng(Properties("FinancialDocument_CompanySite_ID").OriginalValue)

                        'checking for the OriginalValue of date (when it could be changed)
                        If Not ContainerFactory.GetItem(Of IPostingPeriodPermissionService)(Nothing).HasPermission(PostingPeriodPermissions.GeneralLedger, oldDate, OldCompany, oldCompanySite) Then
                            Throw New BW2CancelledException("NoBookingCauseOfLimitation", Nothing)
                        End If
                    End If
                End If
            End If
            ' A document may not be saved for an inactive company; a company ID of 0 skips this
            ' check.
            If Cancel = False Then
                If CompanyId <> 0 Then
                    Dim isActive As Boolean = False
                    Try
                        isActive = Me.Portal.Cache.GetItemBoolean(CompanyId, "[{Company_Active}]")
                    Catch ex As Exception
                        ' If the cache lookup fails, it is logged and the company is treated as
                        ' inactive, so the save is blocked rather than allowed.
                        Me.Portal.Trace.Log(ex, "Failed to check company activity property from cache")
                        isActive = False
                    End Try

                    If Not isActive Then
                        Throw New BW2CancelledException("SalesPurchaseDocumentInactiveCompany", Nothing)
                    End If
                End If
            End If
            MyBase.OnBeforeSave(Cancel)
        End Sub

        ''' <summary>
        ''' Releases the document with the m_saving guard set, so OnCheckForSave does not prompt
        ''' during the save; callers read m_CouldSave afterwards to learn the outcome.
        ''' </summary>
        Public Sub SaveReleased()
            m_saving = True
            Try
                SetStatusReleased()
            Finally
                m_saving = False
            End Try
        End Sub

        ''' <summary>
        ''' handle deleting financial document to recycle bin
        ''' </summary>
        ''' <param name="ItemID">referenced object</param>
        ''' <param name="BOI">information for referenced object</param>
        ''' <param name="DeleteInfo">information for the ongoing delete action</param>
        Public Shared Sub OnDeleteItem(ByVal ItemID As Long, ByVal BOI As BusinessObjectInfo, ByVal DeleteInfo As DeleteInfo)
            ' The caller info may be absent; it is Nothing for programmatic deletes, and that also
            ' decides whether the edit-copy condition below wraps the checks.
            Dim callerInfo As ActionCallerInfo = CType(DeleteInfo.CustomItem("ActionCallerInfo"), ActionCallerInfo)
            Dim deleted As Boolean
            Dim cancelled As Boolean
            ' Unchecked deletes skip all block checks and go straight to the recycle-bin and
            ' related-record handling below.
            If Not DeleteInfo.IsDeletingUnchecked Then
                Dim validateIds As New List(Of Long)
                ' For a keyboard delete in a grid, the first call validates the whole selection
                ' and stores the list in the caller's CustomData. Later calls for the other
                ' selected IDs only confirm membership and leave validateIds empty, so the
                ' database checks run once per batch. Example: with 5, 7 and 9 selected, the call
                ' for 5 checks all three and the calls for 7 and 9 skip them.
                If callerInfo IsNot Nothing AndAlso TypeOf callerInfo.CallingObject Is TreeGrid Then
                    ' in treegrid delete activated via keyboard, the callingobject is the treegrid and its selected elements need to be checked
                    Dim data As List(Of Long) = CType(callerInfo.CustomData("FinancialDocumentBaseDeleteValidatedIds"), List(Of Long))
                    If data Is Nothing Then
                        validateIds.AddRange(CType(callerInfo.CallingObject, TreeGrid).GetSelectedIDs())
                        If Not validateIds.Contains(ItemID) Then
                            Throw New InvalidOperationException(String.Format("Financial document id {0} is not found in the list of ids to check provided by the grid", ItemID)) 'No localization needed
                        End If
                    Else
                        If Not data.Contains(ItemID) Then
                            Throw New InvalidOperationException(String.Format("Financial document id {0} is not found in the list of validated ids, although the list is stored in the action info", ItemID)) 'No localization needed
                        End If
                    End If
                Else
                    ' in all other cases simply check the current item which was activated
                    validateIds.Add(ItemID)
                End If

                ' validateIds is empty when an earlier call in the same batch already validated
                ' this item; in that case no checks run.
                If validateIds.Count > 0 Then
                    Dim blockCause As String = Nothing
                    ' Each entry of blockDefinitions pairs a result-set name (made unique with the
                    ' item ID) with the message key to show. The order of entries sets priority
                    ' among the first five checks.
                    Using checkScript As DBScript = BOI.Portal.CreateDBScript()
                        ' 0 = block criteria 
                        ' 1 = message
                        Dim blockDefinitions As String()() = {
                            New String() {"checkinactivecompanies_" & ItemID, "SalesPurchaseDocumentInactiveCompany"},
                            New String() {"checkvattransfer_" & ItemID, "AccountingEntriesInVATAccounting"},
                            New String() {"checkexport_" & ItemID, "DocumentsAlreadyExported"},
                            New String() {"checkclosedperiod_" & ItemID, "DocumentInClosedAccountingPeriod"},
                            New String() {"checktransfers_" & ItemID, "DocumentsAreTransfered"},
                            New String() {"checkbookinglimitations_" & ItemID, "NoBookingCauseOfLimitation"}
                        }
                        ' When there is no caller info, all selects are placed inside a condition
                        ' that holds only when this item is not an edit copy. For an edit copy
                        ' none of the checks run, and their result tables come back as Nothing.
                        If callerInfo Is Nothing Then
                            ' check edit copy only if implementing action is not triggered via keyboard (this kind of document can not be deleted using keyboard)
                            checkScript.AddIf(DBCondition.Empty, "SELECT FinancialDocument_ID FROM terpFinancialDocuments WHERE FinancialDocument_Source_FinancialDocument_ID IS NOT NULL AND FinancialDocument_ID = " & ItemID)
                        End If
                        ' Each query returns rows only when at least one document in validateIds
                        ' meets the blocking condition, so a single match blocks the whole batch.
                        checkScript.AddSelect(blockDefinitions(0)(0), "SELECT 1 FROM terpFinancialDocuments JOIN terpCompanies ON Company_ID = FinancialDocument_Company_ID WHERE Company_Active = 0 AND FinancialDocument_ID IN (" & String.Join(",", validateIds) & ")")
                        checkScript.AddSelect(blockDefinitions(1)(0), "SELECT 1 FROM terpFinancialDocuments JOIN terpFinancialDocumentsItems ON FinancialDocument_ID = FinancialDocumentItem_FinancialDocument_ID WHERE FinancialDocumentItem_FinancialTransfer_ID IS NOT NULL AND FinancialDocument_ID IN (" & String.Join(",", validateIds) & ")")
                        checkScript.AddSelect(blockDefinitions(2)(0), "SELECT 1 FROM terpFinancialDocuments WHERE FinancialDocument_AccountingExport_ID IS NOT NULL AND FinancialDocument_ID IN (" & String.Join(",", validateIds) & ")")
                        ' Blocks documents whose date falls in a period that another document of
                        ' the same company closes. That other document must belong to the business
                        ' object and status looked up by GUID, and either have the period status
                        ' looked up by GUID with a date range covering the date, or have a blocked
                        ' date on or after it.
                        checkScript.AddSelect(blockDefinitions(3)(0), "SELECT 1 FROM terpFinancialDocuments t1 WHERE t1.FinancialDocument_ID IN (" & String.Join(",", validateIds) & ") " &
                                           "AND EXISTS (SELECT 1 FROM terpFinancialDocuments t2 WHERE t2.FinancialDocument_BOID = " & BOI.Portal.GetItemIDbyGUID("e35e0fb9-e48e-459d-8bf9-e26080229e18") & " AND t2.FinancialDocument_Company_ID = t1.FinancialDocument_Company_ID AND t2.FinancialDocument_Status_Dimension_ID = " & BOI.Portal.GetItemIDbyGUID("430af064-8fd8-41da-8d73-d327af625986") & " " &
                                           "AND ((t2.FinancialDocument_AccountingPeriod_Status_Dimension_ID = " & BOI.Portal.GetItemIDbyGUID("ddf3206c-b070-46aa-930f-a2ce9712618d") & " AND t2.FinancialDocument_Date <= t1.FinancialDocument_Date AND t2.FinancialDocument_DateEnd >= t1.FinancialDocument_Date) " &
                                           "OR (t2.FinancialDocument_DateBlocked IS NOT NULL AND t2.FinancialDocument_Date <= t1.FinancialDocument_Date AND t2.FinancialDocument_DateBlocked >= t1.FinancialDocument_Date)))")
                        ' The transfer check runs only when the registry entry is set and the
                        ' delete caller did not pass IgnoreTransferredTransactionsReadOnly.
                        If CBool(BOI.Portal.RegistryEntry("43069090-685e-4ff9-83ec-1a706ee6da3a")) AndAlso DeleteInfo.CustomItem("IgnoreTransferredTransactionsReadOnly") Is Nothing Then
                            checkScript.AddSelect(blockDefinitions(4)(0), "SELECT 1 FROM terpFinancialDocuments WHERE FinancialDocument_FinancialTransfer_ID IS NOT NULL AND FinancialDocument_ID IN (" & String.Join(",", validateIds) & ")")
                        End If
                        ' This last entry does not select a block condition; it returns each
                        ' document's date, company and site so the permission service can be asked
                        ' per row below.
                        checkScript.AddSelect(blockDefinitions(5)(0), "SELECT FinancialDocument_Date, FinancialDocument_Company_ID, FinancialDocument_CompanySite_ID" & vbCrLf &
                                           "FROM terpFinancialDocuments WHERE FinancialDocument_ID IN (" & String.Join(",", validateIds) & ")")
                        ' Closes the edit-copy condition opened above, only when one was opened.
                        If callerInfo Is Nothing Then checkScript.AddEndIf()
                        Dim results As ResultSet = checkScript.Execute()

                        ' Stops at the first of the five SQL checks that returned rows. Example: a
                        ' document that is both exported and in a closed period reports
                        ' DocumentsAlreadyExported.
                        For i As Integer = 0 To blockDefinitions.Count - 2 ' last entry is only used for second validate
                            Dim blockTable As Table = results.GetTable(blockDefinitions(i)(0))
                            If blockTable IsNot Nothing AndAlso blockTable.RowCount > 0 Then
                                blockCause = blockDefinitions(i)(1)
                                Exit For
                            End If
                        Next

                        ' Evaluated after the loop, so a missing booking permission on any row
                        ' replaces any cause found above as the reported message.
                        If results.GetTable(blockDefinitions(5)(0)) IsNot Nothing Then
                            'in this block also check whether there is no document with closed period, but disregarding within the document and the current one, that's why it can't be done on document save level
                            Dim permissionService As IPostingPeriodPermissionService = ContainerFactory.GetItem(Of IPostingPeriodPermissionService)(Nothing)
                            If results.GetTable(blockDefinitions(5)(0)).GetTableRows.Any(Function(x) Not permissionService.HasPermission(PostingPeriodPermissions.GeneralLedger,
                                                                                                                  x.AsDateTime("FinancialDocument_Date"),
                                                                                                                  x.AsInt64("FinancialDocument_Company_ID"),
                                                                                                                  x.AsInt64("FinancialDocument_CompanySite_ID"))) Then
                                blockCause = blockDefinitions(5)(1)
                            End If
                        End If
                    End Using

                    If blockCause IsNot Nothing Then
                        ' Sets the multi-action answer to Cancel before throwing, so the batch
                        ' records a cancel answer for this delete.
                        If callerInfo IsNot Nothing Then callerInfo.MultiActionAnswer = MessageBoxButton.Cancel
                        Throw New BW2CancelledException(blockCause, Nothing)
                    Else
                        If callerInfo IsNot Nothing Then
                            ' The validated list is stored only on success, so the later calls of
                            ' the same grid delete find it and skip the checks.
                            callerInfo.CustomData("FinancialDocumentBaseDeleteValidatedIds") = validateIds
                        End If
                    End If
                End If
            End If

            ' Now do the deleting
            Dim doc As Table = DeleteInfo.Portal.GetTableNoCacheUpdate(String.Format("SELECT FinancialDocument_Status_Dimension_ID, FinancialDocument_Source_FinancialDocument_ID FROM terpFinancialDocuments WHERE FinancialDocument_ID = {0}", ItemID))
            ' Reads the current status and source of this document directly from the database,
            ' bypassing the cache, and assumes the document row exists.
            deleted = doc.GetValueAsInt64(0, "FinancialDocument_Status_Dimension_ID") = Nortavex.Business.Constants.Finance.Dimensions.FinancialDocumentStatusDeleted.Id
            cancelled = doc.GetValueAsInt64(0, "FinancialDocument_Source_FinancialDocument_ID") <> 0
            ' A document already in the recycle-bin status cannot be deleted again and raises a
            ' security exception. An edit copy (source set) is not moved to the recycle bin, but
            ' its related records are still detached.
            If Not deleted Then
                If Not cancelled Then
                    DeleteToRecycleBin(ItemID, BOI.ID, DeleteInfo)
                End If
                SetNullForRelatedItems(ItemID, DeleteInfo)
            Else
                Throw New BW2SecurityException("no delete permission")
            End If
        End Sub

        ''' <summary>
        ''' Queues updates in the before-delete script so they run ahead of the delete. For a
        ''' released document, sales and purchase documents lose their transfer link; cancellation
        ''' documents without their own cancellation link clear the delete-transfer link instead.
        ''' </summary>
        Private Shared Sub SetNullForRelatedItems(ByVal itemId As Long, ByVal deleteInfo As DeleteInfo)
            deleteInfo.BeforeDeleteDBScript.AddSQL($"UPDATE terpSalesDocuments SET SalesDocument_FinancialTransfer_ID=NULL WHERE SalesDocument_ID=(SELECT FinancialDocument_SalesDocument_ID FROM terpFinancialDocuments WHERE FinancialDocument_ID = {itemId} AND (FinancialDocument_Cancellation=0 OR NOT FinancialDocument_Cancellation_FinancialDocument_ID IS NULL) AND FinancialDocument_Status_Dimension_ID={FinancialDocumentStatus.ID.Released})")
            deleteInfo.BeforeDeleteDBScript.AddSQL($"UPDATE terpPurchaseDocuments SET PurchaseDocument_FinancialTransfer_ID=NULL WHERE PurchaseDocument_ID=(SELECT FinancialDocument_PurchaseDocument_ID FROM terpFinancialDocuments WHERE FinancialDocument_ID = {itemId} AND (FinancialDocument_Cancellation=0 OR NOT FinancialDocument_Cancellation_FinancialDocument_ID IS NULL) AND FinancialDocument_Status_Dimension_ID={FinancialDocumentStatus.ID.Released})")
            deleteInfo.BeforeDeleteDBScript.AddSQL($"UPDATE terpSalesDocuments SET SalesDocument_Delete_FinancialTransfer_ID=NULL WHERE SalesDocument_ID=(SELECT FinancialDocument_SalesDocument_ID FROM terpFinancialDocuments WHERE FinancialDocument_ID = {itemId} AND FinancialDocument_Cancellation=1 AND FinancialDocument_Cancellation_FinancialDocument_ID IS NULL AND FinancialDocument_Status_Dimension_ID={FinancialDocumentStatus.ID.Released})")
            deleteInfo.BeforeDeleteDBScript.AddSQL($"UPDATE terpPurchaseDocuments SET PurchaseDocument_Delete_FinancialTransfer_ID=NULL WHERE PurchaseDocument_ID=(SELECT FinancialDocument_PurchaseDocument_ID FROM terpFinancialDocuments WHERE FinancialDocument_ID={itemId} AND FinancialDocument_Cancellation=1 AND FinancialDocument_Cancellation_FinancialDocument_ID IS NULL AND FinancialDocument_Status_Dimension_ID={FinancialDocumentStatus.ID.Released})")
            ' Documents that name this one as their cancellation are turned back into
            ' non-cancelled documents.
            deleteInfo.BeforeDeleteDBScript.AddSQL($"UPDATE terpFinancialDocuments SET FinancialDocument_Cancellation_FinancialDocument_ID=NULL, FinancialDocument_Cancellation=0 WHERE FinancialDocument_Cancellation_FinancialDocument_ID={itemId}")
            ' If this is an edit copy, its document links are moved to the source document so
            ' attachments survive the delete.
            deleteInfo.BeforeDeleteDBScript.AddSQL($"UPDATE terpDocumentsLinks SET DocumentLink_Item_ID = FinancialDocument_Source_FinancialDocument_ID FROM terpDocumentsLinks JOIN terpFinancialDocuments ON DocumentLink_Item_ID = FinancialDocument_ID AND FinancialDocument_Source_FinancialDocument_ID <> 0 AND FinancialDocument_ID = {itemId}")
            deleteInfo.BeforeDeleteDBScript.AddSQL($"UPDATE terpFinancialStatementsItemsRelations SET FinancialStatementItemRelation_FinancialDocument_ID = NULL WHERE FinancialStatementItemRelation_FinancialDocument_ID = {itemId}")
            ' The expense is selected only when this document is released. The following If block
            ' uses that result set: its placeholder resolves to the selected Expense_ID, and the
            ' block runs only when a row was found.
            deleteInfo.BeforeDeleteDBScript.AddSelect("transferedexpense", $"SELECT Expense_ID FROM terpExpenses WHERE Expense_ID = (SELECT FinancialDocument_Expense_ID FROM terpFinancialDocuments WHERE FinancialDocument_ID={itemId} AND FinancialDocument_Status_Dimension_ID={FinancialDocumentStatus.ID.Released})")
            deleteInfo.BeforeDeleteDBScript.AddIf(DBCondition.NonEmpty, "transferedexpense")
            deleteInfo.BeforeDeleteDBScript.AddSQL("UPDATE terpExpenses SET Expense_FinancialTransfer_ID=NULL WHERE Expense_ID = [{ResultSet.transferedexpense.Expense_ID}]")
            ' Recomputes the closed status of the expense report that owns the detached expense,
            ' inside the same conditional block.
            Services.ExpenseReport.UpdateClosedStatus(deleteInfo.BeforeDeleteDBScript, "(SELECT Expense_ExpenseReport_ID FROM terpExpenses WHERE Expense_ID = [{ResultSet.transferedexpense.Expense_ID}])")
            deleteInfo.BeforeDeleteDBScript.AddEndIf()
        End Sub

        ''' <summary>
        ''' Performs a soft delete. It marks the item under a "RecyleBin." key in the delete info,
        ''' queues the real delete for later, stamps the deleted status with reason, date and user,
        ''' and posts a delete server event through the same additional script.
        ''' </summary>
        Private Shared Sub DeleteToRecycleBin(ByVal itemId As Long, ByVal itemBoid As Long, ByVal deleteInfo As DeleteInfo)
            Dim reason As String = deleteInfo.GetDeleteReason()
            deleteInfo.CustomItem("RecyleBin." & itemId) = True
            deleteInfo.DeleteLater(itemId, itemBoid)
            Dim strSQL As String = $"
UPDATE terpFinancialDocuments
SET FinancialDocument_Status_Dimension_ID = {Nortavex.Business.Constants.Finance.Dimensions.FinancialDocumentStatusDeleted.Id},
FinancialDocument_DeleteReason = {CDBStr(reason)},
FinancialDocument_DateDelete = {BusinessProperty.GetTimeStamp(Date.Today, DateFormat.ShortDate)},
FinancialDocument_Delete_User_ID = {deleteInfo.Portal.User.ID}
WHERE FinancialDocument_ID = {itemId}
"
            deleteInfo.AdditionalDBScript.AddSQL(strSQL)

            Dim se As New ServerEventInfo(ServerEventEnum.DeleteEvent, itemId, itemBoid, deleteInfo.Portal.User.ID, Long.MaxValue, String.Empty, String.Empty)
            ' The event carries the item's assignment details as collected for the delete, so
            ' listeners receive them along with the event.
            se.DataDictionary = BusinessSuiteBase.GetItemAssignmentEventDetailsOnDelete(deleteInfo.Portal, itemId, itemBoid)
            deleteInfo.Portal.PostServerEvent(deleteInfo.AdditionalDBScript, se, Nothing)
        End Sub

        ''' <summary>
        ''' Any status other than in process forces read-only, on top of whatever the base decided.
        ''' </summary>
        Protected Overrides Sub SetReadOnly()
            MyBase.SetReadOnly()
            If CLng(Me.Properties("FinancialDocument_Status_Dimension_ID").Value) <> FinancialDocumentStatus.ID.InProcess Then
                Me.ReadOnly = True
            End If
            ' Despite its name, isReadOnly is True when the document is editable and CanSave
            ' allows saving; it enables the two save menus.
            Dim isReadOnly As Boolean = (Not Me.ReadOnly AndAlso CanSave())
            Me.Menus("MySaveAndClose").Enabled = isReadOnly
            Me.Menus("SaveAndNew_local").Enabled = isReadOnly
            Me.Menus("Edit").Enabled = IsEditMenuEnabled()
            ' Copy and edit stays available for released documents but not for documents already
            ' in the recycle bin.
            Me.Menus("CopyAndEdit").Enabled = Not IsDeletedToRecycleBin()

            ' Once a document is saved, its company can no longer be changed.
            If Me.ID <> 0 Then Me.Properties("FinancialDocument_Company_ID").ReadOnly = True

        End Sub

        ''' <summary>
        ''' Edit applies only to read-only documents. It stays enabled for unsaved ones, and is
        ''' disabled when the document is exported, transferred while the transferred-read-only
        ''' registry setting is on, or in the recycle bin.
        ''' </summary>
        Private Function IsEditMenuEnabled() As Boolean
            If Not Me.ReadOnly Then
                Return False
            End If

            If ID = 0 Then
                Return True
            End If

            If Not Properties("FinancialDocument_AccountingExport_ID").IsEmpty Then
                Return False
            End If

            If Not Properties("FinancialDocument_FinancialTransfer_ID").IsEmpty AndAlso Nortavex.Business.Constants.Finance.Registry.TransferredDocumentsReadOnly.Value Then
                Return False
            End If

            If IsDeletedToRecycleBin() Then
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Opens an edit copy in place of this document: the current item closes and the copy is
        ''' shown. If no copy could be made, the current item stays open.
        ''' </summary>
        <CallableAction(CallableActionMode.None)>
        Public Overridable Sub SetStatusInProcess()
            Dim newItem As BusinessItem = CreateCopyInProcess()
            If newItem IsNot Nothing Then
                Me.Close()
                newItem.Show()
            End If
        End Sub

        ''' <summary>
        ''' Same as SetStatusInProcess, but the edit copy is shown modally.
        ''' </summary>
        Public Shadows Sub SetStatusInProcessAndShowDialog()
            Dim newItem As BusinessItem = CreateCopyInProcess()
            If newItem IsNot Nothing Then
                Me.Close()
                newItem.ShowDialog()
            End If
        End Sub

        ''' <summary>
        ''' Returns the edit copy of a saved, non-copy document, reusing or replacing an existing
        ''' one. It returns Nothing when CopyItem fails.
        ''' </summary>
        Public Function CreateCopyInProcess() As FinancialDocumentBase
            If Me.Properties("FinancialDocument_Source_FinancialDocument_ID").ValueAsInt64 <> 0 Then
                Throw New InvalidOperationException("Financial document is already an edit copy")
            End If

            If Me.ID = 0 Then
                Throw New InvalidOperationException("Edit copy can be created for an existing document") 'No localization needed
            End If
            Dim result As FinancialDocumentBase

            'check if we haven't already an editcopy
            Dim OldFDID As Long = 0
            Dim OldFDItemBOID As Long = 0

            ' Looks for an existing edit copy pointing at this document; only the first row found
            ' is used.
            Dim tblFD As Table = Me.Portal.GetTable("SELECT FinancialDocument_ID,  FinancialDocument_BOID" & vbCrLf &
                                                   "FROM terpFinancialDocuments" & vbCrLf &
                                                   "WHERE FinancialDocument_Source_FinancialDocument_ID = " & Me.ID)
            If tblFD.RowCount > 0 Then
                OldFDID = CLng(tblFD.GetValue(0, 0))
                OldFDItemBOID = CLng(tblFD.GetValue(0, 1))
            End If

            If OldFDID <> 0 Then
                'we already have an edit copy -> ask if we should delete it and generate a new one
                Dim oldfditem As BusinessItem = Me.Portal.OpenItem(OldFDID, OldFDItemBOID, BusinessItem.OpenStyle.Normal)
                ' Yes reuses the open existing copy. Otherwise that copy is deleted and the method
                ' calls itself, and the new lookup then finds no copy and creates a fresh one.
                If MyBase.Ask(Of IInteractive)(YesNoResult.Yes, "RestoreAccountingEntries", "Prime", False, Nothing, Nothing) = YesNoResult.Yes Then
                    'use it
                    Return CType(oldfditem, FinancialDocumentBase)
                Else
                    'delete it
                    oldfditem.Delete()
                    Return CreateCopyInProcess()
                End If
            End If
            ' Copies the four entry kinds filtered by this document as parent, with no property
            ' conditions. IsCopyAndEdit False keeps the number and records this document as the
            ' copy's source.
            result = CType(Me.CopyItem({"", "", "", ""},
                                 {Nortavex.Business.Constants.Finance.Objects.AccountingEntry.Guid, Nortavex.Business.Constants.Finance.Objects.AccountingEntryVat.Guid, Nortavex.Business.Constants.Finance.Objects.AccountingEntryRateDifference.Guid, Nortavex.Business.Constants.Finance.Objects.AccountingEntryVatNotReclaimable.Guid},
                                 {"FinancialDocumentItem_FinancialDocument_ID=[{Parent.Item_ID}]", "FinancialDocumentItem_FinancialDocument_ID=[{Parent.Item_ID}]", "FinancialDocumentItem_FinancialDocument_ID=[{Parent.Item_ID}]", "FinancialDocumentItem_FinancialDocument_ID=[{Parent.Item_ID}]"},
                                 False), FinancialDocumentBase)
            Return result
        End Function

        ''' <summary>
        ''' Releases the document, showing messages instead of throwing for the known failure kinds,
        ''' and sets m_CouldSave to True only when the release went through.
        ''' </summary>
        <CallableAction(CallableActionMode.None)>
        Public Overridable Sub SetStatusReleased()
            m_CouldSave = False
            Dim FinancialDocumentItemSourceID As Long = CLng(Properties("FinancialDocument_Source_FinancialDocument_ID").Value)

            'it s a first save
            If FinancialDocumentItemSourceID = 0 Then
                Try
                    Silent = True
                    If Save() Then
                        Using releaseScript As DBScript = Portal.CreateTransactionalDBScript()
                            If CreateRoundingEntries(GetCompanyCurrency, releaseScript, _
                                                     ID, "", 0, 0, 0, 0, Date.MinValue) Then
                                releaseScript.Execute()
                                Me.Properties("FinancialDocument_Status_Dimension_ID").ManagedValue = FinancialDocumentStatus.ID.Released
                                Me.SaveAndClose()
                                m_CouldSave = True
                            End If
                        End Using
                    End If
                Catch ex As PelriVexException When TypeOf ex.Mark Is String
                    Select Case CStr(ex.Mark)
                        Case "FinancialAccounts"
                            Me.MsgBox("ErrorFinancialAccount", "Prime", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing, "")
                        Case "DocumentDate"
                            Me.MsgBox("ErrorDocumentDate", "Prime", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing, "")
                    End Select
                Catch ex As OblaTec.BW2Browser.BusinessObjects.BW2DataException
                    OnDataException(ex, False)
                Finally
                    Silent = False
                End Try

            Else
                ' Release of an edit copy. The copy is saved first, then one transactional script
                ' replaces the source's entries with the copy's entries, copies the header fields
                ' back and moves links. The copy is deleted only after that script succeeds.
                Try
                    Dim pFDI As BusinessItem
                    Dim saveResult As Boolean = False

                    Try
                        Silent = True
                        saveResult = Me.Save
                    Finally
                        Silent = False
                    End Try

                    If saveResult Then

                        Using releaseScript As DBScript = Me.Portal.CreateTransactionalDBScript()

                            ' Header fields that are written back from the edit copy to the source
                            ' document.
                            Dim oldProperties As String() = {"FinancialDocument_Priority_Dimension_ID", "FinancialDocument_Flag_Dimension_ID", "FinancialDocument_Company_ID", "FinancialDocument_CompanySite_ID", "FinancialDocument_Date", "FinancialDocument_Text", "FinancialDocument_Personnel_ID", "FinancialDocument_Remarks", "FinancialDocument_DateEnd", "FinancialDocument_AccountingPeriod_Status_Dimension_ID", "FinancialDocument_DateBlocked", "FinancialDocument_Provisional"}

                            Dim where As String = "SELECT FinancialDocumentItem_ID FROM terpFinancialDocumentsItems WHERE FinancialDocumentItem_FinancialDocument_ID=" & CStr(FinancialDocumentItemSourceID)

                            ' Removes all five kinds of entries from the source, including
                            ' rounding corrections, which CopyItem never copies; the rounding
                            ' entries are regenerated for the copy just below.
                            releaseScript.AddDeleteItemsUnchecked(where, Nortavex.Business.Constants.Finance.Objects.AccountingEntry.Id)
                            releaseScript.AddDeleteItemsUnchecked(where, Nortavex.Business.Constants.Finance.Objects.AccountingEntryVat.Id)
                            releaseScript.AddDeleteItemsUnchecked(where, Nortavex.Business.Constants.Finance.Objects.AccountingEntryRoundingCorrection.Id)
                            releaseScript.AddDeleteItemsUnchecked(where, Nortavex.Business.Constants.Finance.Objects.AccountingEntryRateDifference.Id)
                            releaseScript.AddDeleteItemsUnchecked(where, Nortavex.Business.Constants.Finance.Objects.AccountingEntryVatNotReclaimable.Id)

                            'added from Editcopy of saved items to Originaldocuments
                            If Not CreateRoundingEntries(GetCompanyCurrency, releaseScript, ID, "", 0, 0, 0, 0, Date.MinValue) Then Return

                            Try
                                ' If the source cannot be opened because it is locked, the message
                                ' is shown and the sub exits before the script runs, so nothing
                                ' changes and the copy stays.
                                pFDI = Me.OpenItem(FinancialDocumentItemSourceID, BusinessItem.OpenStyle.Normal, Nothing)
                            Catch ex As BW2SecurityException
                                Me.MsgBox("ItemIsLocked", "BW2ItemLocked", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
                                Exit Sub
                            End Try

                            'Properties kopieren, die bereits erfasst worden sind
                            For i As Integer = 0 To oldProperties.GetUpperBound(0)
                                pFDI.Properties(oldProperties(i)).ManagedValue = Me.Properties(oldProperties(i)).Value
                            Next i

                            ' Each release gives the source a new released GUID.
                            pFDI.Properties()("FinancialDocument_ReleasedGuid").ManagedValue = System.Guid.NewGuid.ToString

                            ' The copy's items are re-parented to the source in the same script in
                            ' which the source is saved, so both changes commit together.
                            releaseScript.AddSQL("UPDATE terpFinancialDocumentsItems SET FinancialDocumentItem_FinancialDocument_ID=" & CStr(FinancialDocumentItemSourceID) & " WHERE FinancialDocumentItem_FinancialDocument_ID=" & CStr(ID))
                            pFDI.SaveAndCloseToDBScript(releaseScript, False)
                            releaseScript.AddSQL("UPDATE terpDocumentsLinks SET DocumentLink_Item_ID = " & CStr(FinancialDocumentItemSourceID) & " WHERE DocumentLink_Item_ID = " & CStr(ID))

                            releaseScript.Execute()
                        End Using
                        ' The copy is deleted only after the script has executed, and success is
                        ' flagged only after that.
                        Me.Delete()
                        m_CouldSave = True
                    End If
                Catch ex As PelriVexException When TypeOf ex.Mark Is String
                    Select Case CStr(ex.Mark)
                        Case "FinancialAccounts"
                            Me.MsgBox("ErrorFinancialAccount", "Prime", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing, "")
                        Case "DocumentDate"
                            Me.MsgBox("ErrorDocumentDate", "Prime", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing, "")
                    End Select
                    ' On a check or data failure, the lock on the source document is released in
                    ' its own transaction, so the source is not left locked by the earlier
                    ' OpenItem.
                    If FinancialDocumentItemSourceID <> 0 Then
                        Using dbs As DBScript = Me.Portal.CreateTransactionalDBScript()
                            dbs.AddUnlockItem(FinancialDocumentItemSourceID, Me.Portal.GetItemBOID(FinancialDocumentItemSourceID))
                            dbs.Execute()
                        End Using
                    End If
                Catch ex As OblaTec.BW2Browser.BusinessObjects.BW2DataException
                    OnDataException(ex, False)
                    If FinancialDocumentItemSourceID <> 0 Then
                        Using dbs As DBScript = Me.Portal.CreateTransactionalDBScript()
                            dbs.AddUnlockItem(FinancialDocumentItemSourceID, Me.Portal.GetItemBOID(FinancialDocumentItemSourceID))
                            dbs.Execute()
                        End Using
                    End If
                Catch ex As Exception
                    ' Any other error is only shown; the source lock is not released on this path.
                    Me.MsgBox(ex.Message, "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Clones this document and its child entries into a new item within one transactional
        ''' script. For each index i, Properties(i) holds semicolon-separated boolean property names
        ''' that must all be true, GUIDs(i) names a business object or group, and SQLs(i) filters
        ''' the rows to copy. It returns the opened new item, or Nothing after an error was
        ''' reported.
        ''' </summary>
        Protected Function CopyItem(ByVal Properties As String(), ByVal GUIDs As String(), ByVal SQLs As String(), Optional ByVal IsCopyAndEdit As Boolean = False) As BusinessItem
            Dim app As BW2Browser.Application = Me.Application
            Dim itemPortal As Portal = Me.Portal
            Try

                app.Hourglass()
                Dim orgid As Long = Me.ID
                Dim orgItem As BusinessItem = Me
                ' The new item uses this document's own business object, so derived document types
                ' copy into their own type.
                Dim item As BusinessItem = MyBase.CreateItem(MyBase.BusinessObject.GUID, True)
                Dim oi As Long = item.BusinessObject.ID
                Dim newItem As Long

                item.CopyFrom(orgItem)

                ' Copy and edit makes an independent document: links to sales, purchase and
                ' transfer data are cleared, the type is set from a GUID lookup and the date is
                ' today. Otherwise the edit copy keeps the number, records its source and gets a
                ' new released GUID.
                If IsCopyAndEdit Then
                    item.Properties("FinancialDocument_SalesDocument_ID").ManagedValue = Nothing
                    item.Properties("FinancialDocument_PurchaseDocument_ID").ManagedValue = Nothing
                    item.Properties("FinancialDocument_FinancialTransfer_ID").ManagedValue = Nothing
                    item.Properties("FinancialDocument_ReleasedGuid").Value = Nothing
                    item.Properties("FinancialDocument_Type_Dimension_ID").ManagedValue = Me.Portal.GetItemIDbyGUID("10c64270-46b2-4f9d-8826-49e9fe15ea26")
                    item.Properties("FinancialDocument_Date").Value = Date.Today
                Else
                    item.Properties("FinancialDocument_Number").ManagedValue = Me.Properties("FinancialDocument_Number").Value ' must be set again, otherwise new number is used
                    item.Properties("FinancialDocument_Source_FinancialDocument_ID").Value = orgid
                    item.Properties("FinancialDocument_ReleasedGuid").Value = System.Guid.NewGuid.ToString
                End If
                ' Copies of either kind always start in process, created by the current user.
                item.Properties("FinancialDocument_Status_Dimension_ID").Value = FinancialDocumentStatus.ID.InProcess
                item.Properties("Runtime_IsGeneratedByCopyItem").Value = True
                item.Properties("FinancialDocument_Personnel_ID").Value = Me.Portal.User.ID
                ' Saving the new header, importing its entries, closing the original and moving
                ' links all happen in this single transactional script.
                Using dbs As DBScript = itemPortal.CreateTransactionalDBScript()

                    item.SaveAndCloseToDBScript(dbs, False)

                    Dim Stream As New IO.MemoryStream
                    Dim Writer As New IO.BinaryWriter(Stream)

                    Dim ITI As New Portal.ItemTranslatorInfo

                    ' Maps the original ID to the new item's GUID, so imported entries that refer
                    ' to the original parent are written against the new item.
                    ITI.AddTranslateIDToGuid(orgid, item.GUID)
                    ITI.ExportAsNewItems = True


                    Dim p As Integer = 0
                    Dim DebitCreditAccount As BusinessObjectInfo

                    'BUG: [{Item_Id}] corresponds to the ProcessID, not to the new created replacement item for release
                    'WORKAROUND: ItemID of the Parent Item is now available with [{Parent.Item_ID}]
                    Dim dct As IDictionary = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)
                    ' Supplies the original ID for the [{Parent.Item_ID}] placeholder in the
                    ' filter SQL.
                    dct("Parent.Item_ID") = orgid

                    ' A condition such as "A;B" requires both properties A and B to be true; an
                    ' empty string imposes no condition.
                    For i As Integer = 0 To Properties.GetUpperBound(0)
                        Dim fields As String() = Split(Properties(i), ";")
                        Dim FieldOK As Boolean = True

                        For j As Integer = 0 To fields.GetUpperBound(0)
                            If fields(j) <> "" Then
                                If Not CBool(Me.Properties(fields(j)).Value) Then
                                    FieldOK = False
                                    Exit For
                                End If
                            End If
                        Next j

                        ' A business object GUID exports one table, a group GUID exports one table
                        ' per member, and an unknown GUID is only logged.
                        If itemPortal.ConfigurationInfo.BusinessObjectInfos.Exists(GUIDs(i)) Then
                            'check if item available
                            If FieldOK Then
                                DebitCreditAccount = itemPortal.ConfigurationInfo.BusinessObjectInfos(GUIDs(i))
                                Writer.Write(DebitCreditAccount.GUID)
                                itemPortal.ExportAllItems(DebitCreditAccount, Writer, orgItem.ReplaceSQL(SQLs(i), True, dct, True), "", ITI)
                                ' p counts the tables written, so the import loop below reads
                                ' exactly that many.
                                p += 1
                            End If
                        ElseIf itemPortal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(GUIDs(i)) Then
                            'check if item available
                            If FieldOK Then 'Checks only for dimension
                                For Each DebitCreditAccount In itemPortal.ConfigurationInfo.BusinessObjectGroupInfos(GUIDs(i)).Members
                                    Writer.Write(DebitCreditAccount.GUID)
                                    itemPortal.ExportAllItems(DebitCreditAccount, Writer, orgItem.ReplaceSQL(SQLs(i), True, dct, True), "", ITI)
                                    p += 1
                                Next DebitCreditAccount
                            End If
                        Else
                            itemPortal.Trace.Log("Invalid GUID in CopyItem ignored: " & GUIDs(i), Me)
                        End If

                    Next i

                    ' The original is hidden and its close is queued into the same script, so it
                    ' is released together with the copy being created.
                    orgItem.Hide()
                    orgItem.CloseToDBScript(dbs)

                    'BusinessSuite "Farm" Expepected, because there is a rule, how the object should be proceeded
                    Stream.Seek(0, IO.SeekOrigin.Begin)
                    ' The stream is rewound and read back in the order it was written: a business
                    ' object GUID, then that table's data.
                    Dim Reader As New IO.BinaryReader(Stream)

                    Dim BOI As BusinessObjectInfo
                    For i As Integer = 0 To p - 1
                        Dim boi_guid As String = Reader.ReadString
                        BOI = itemPortal.ConfigurationInfo.BusinessObjectInfos(boi_guid)
                        itemPortal.ImportTable(Reader, dbs, False, BOI, True, BusinessObjectInfo.ExportDataStyle.Synchronize, ITI)
                    Next i

                    ' References that could not be resolved during the import are resolved now,
                    ' inside the same script.
                    Dim resolve As ArrayList = CType(dbs("ImportResolveLater"), ArrayList)

                    If resolve IsNot Nothing Then ResolveStruct.Resolve(itemPortal, dbs, resolve)

                    Reader.Close()
                    Writer.Close()
                    If IsCopyAndEdit Then
                        ' For copy and edit, the new entries lose their transfer IDs; the resolver
                        ' string stands for the new item's ID once the script runs.
                        dbs.AddSQL("UPDATE terpFinancialDocumentsItems SET FinancialDocumentItem_FinancialTransfer_ID=NULL WHERE FinancialDocumentItem_FinancialDocument_ID=" & ResolveID.GetResolverString(dbs, item.GUID))
                    End If
                    If Not IsCopyAndEdit Then
                        'DESIGN: Dokument-Links umkopieren
                        dbs.AddSQL("UPDATE terpDocumentsLinks SET DocumentLink_Item_ID = " & ResolveID.GetResolverString(dbs, item.GUID) & " WHERE DocumentLink_Item_ID = " & CStr(ID))
                    End If

                    Dim result As ResultSet = dbs.Execute()

                    ' The new database ID is taken from the script result by the item's GUID and
                    ' used to reopen the saved copy.
                    newItem = dbs.GetResolvedID(result, item.GUID)
                    app.EndHourglass()

                    item = app.Portal.OpenItem(newItem, oi, BusinessItem.OpenStyle.Normal)

                    Return item

                End Using

            Catch ex As BW2DataException
                app.EndHourglass()
                OnDataException(ex, False)
            Catch ex As Exception
                app.EndHourglass()
                app.Portal.Trace.Log(ex, "Failed to copy a financial document", Nothing)
                app.StartItem.MsgBox(ex.Message, "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
            Finally
                app = Nothing
            End Try

            Return Nothing
        End Function

        ''' <summary>
        ''' Creates an independent in-process copy of this document with its entries and shows it,
        ''' if the copy succeeded.
        ''' </summary>
        <CallableAction(CallableActionMode.None)>
        Public Sub CopyAndEdit()
            Dim InProcessItem As BusinessItem = CopyItem({"", "", "", ""},
                                 {Nortavex.Business.Constants.Finance.Objects.AccountingEntry.Guid, Nortavex.Business.Constants.Finance.Objects.AccountingEntryVat.Guid, Nortavex.Business.Constants.Finance.Objects.AccountingEntryRateDifference.Guid, Nortavex.Business.Constants.Finance.Objects.AccountingEntryVatNotReclaimable.Guid},
                                 {"FinancialDocumentItem_FinancialDocument_ID=[{Parent.Item_ID}]", "FinancialDocumentItem_FinancialDocument_ID=[{Parent.Item_ID}]", "FinancialDocumentItem_FinancialDocument_ID=[{Parent.Item_ID}]", "FinancialDocumentItem_FinancialDocument_ID=[{Parent.Item_ID}]"},
                                 True)
            If InProcessItem IsNot Nothing Then InProcessItem.Show()
        End Sub

        ''' <summary>
        ''' Runs the custom menu actions with m_OnCopying set. Any error is shown as a message, and
        ''' the base handler runs afterwards in every case.
        ''' </summary>
        Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As MouseButtons)

            Try
                m_OnCopying = True

                Select Case Key
                    Case "MySaveAndClose"
                        SetStatusReleased()

                    Case "SaveAndNew_local"
                        ' The GUID, parent and date are captured before the release, because a
                        ' successful release closes this item.
                        Dim itemGuid As String = Me.BusinessObject.GUID
                        Dim referringParent As BusinessItem = Me.Parent
                        Dim currentDate As Date = Me.DocumentDate
                        SetStatusReleased()
                        ' A new document is created only when the release closed this item, and it
                        ' gets the same date. It is created under the parent if the parent is
                        ' still open, otherwise through the current portal.
                        If Me.IsClosed Then
                            Dim NewItem As BusinessItem
                            If referringParent Is Nothing OrElse referringParent.IsClosed Then
                                NewItem = BW2Browser.Portal.CurrentInstance.CreateItem(itemGuid, False)
                            Else
                                NewItem = referringParent.CreateItem(itemGuid, False)
                            End If
                            NewItem.Properties("FinancialDocument_Date").Value = currentDate
                            NewItem.Show()
                        End If
                    'We do nothing if cancel or failed

                    Case "Edit"
                        SetStatusInProcess()

                    Case "CopyAndEdit"
                        CopyAndEdit()
                End Select


            Catch ex As Exception
                Me.MsgBox(ex.Message, "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
            Finally
                m_OnCopying = False
            End Try
            MyBase.OnMenuItemClick(Key, button)
        End Sub

        Protected Overrides Sub OnControlEvent(ByVal sender As BW2Browser.Forms.Control, ByVal e As BW2Browser.Forms.ControlEventArg)
            ' Ctrl+N first builds the next document with this one's site and date, then releases
            ' the current document. The new one is shown only if the release succeeded; otherwise
            ' it is closed.
            MyBase.OnControlEvent(sender, e)

            If e.Name = "CheckHotKey" Then
                If e.StringArgument("Shortcut") = "Control+N" Then
                    If Not Me.ReadOnly AndAlso CanSave() Then
                        Dim newItem As BusinessItem = Nothing
                        Try
                            newItem = CreateItem(BusinessObject.GUID, False)
                            newItem.Properties("FinancialDocument_CompanySite_ID").ManagedValue = Me.Properties("FinancialDocument_CompanySite_ID").Value
                            newItem.Properties("FinancialDocument_Date").Value = DocumentDate
                            SaveReleased()
                            If m_CouldSave Then
                                newItem.Show()
                            Else
                                newItem.Close()
                            End If
                        Catch ex As Exception
                            ' If the release threw, the half-prepared new item is closed unless it
                            ' was already shown or closed.
                            If newItem IsNot Nothing AndAlso Not m_CouldSave AndAlso Not newItem.IsClosed Then newItem.Close()
                            Me.MsgBox(ex.Message, "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
                        End Try
                    End If
                End If
            ElseIf e.Name = "MenuItem.NewItem" Then
                ' Before the platform creates a new item, this one is saved silently; setting
                ' Handled stops the new item when the save fails or a check mark is raised.
                Try
                    Me.Silent = True
                    If Not Me.Save Then e.Handled = True
                Catch ex As PelriVexException When TypeOf ex.Mark Is String
                    Select Case CStr(ex.Mark)
                        Case "FinancialAccounts"
                            Me.MsgBox("ErrorFinancialAccount", "Prime", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing, "")
                            e.Handled = True
                        Case "DocumentDate"
                            Me.MsgBox("ErrorDocumentDate", "Prime", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing, "")
                            e.Handled = True
                    End Select
                Catch ex As OblaTec.BW2Browser.BusinessObjects.BW2DataException
                    Me.Silent = False
                    OnDataException(ex, False)
                    e.Handled = True
                Catch ex As Exception
                    Me.MsgBox(ex.Message, "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
                    e.Handled = True
                Finally
                    Me.Silent = False
                End Try
            End If

        End Sub

        ''' <summary>
        ''' Read-only documents get the Edit button, disabled when the document's date falls in a
        ''' closed accounting period, which can override what SetReadOnly enabled. Editable
        ''' documents get the two save buttons.
        ''' </summary>
        Protected Overrides Sub OnFillToolBar()
            MyBase.OnFillToolBar()
            If Me.ReadOnly Then
                Host.ToolBar.Add(Menus("Edit"), True, 0)
                If ID <> 0 Then
                    Dim period As AccountingPeriod = m_CompanyAccountingPeriods.GetPeriodByDate(DocumentDate)
                    If period IsNot Nothing AndAlso period.IsClosed Then
                        Menus("Edit").Enabled = False
                    End If
                End If
            Else
                Host.ToolBar.Add(Me.Menus("MySaveAndClose"), True, 0)
                Host.ToolBar.Add(Me.Menus("SaveAndNew_local"), True, 0)
            End If
        End Sub

        ''' <summary>
        ''' Adds history entries for the recycle-bin user, reason and date when they are set, and
        ''' makes document grids read-only for documents in the recycle bin.
        ''' </summary>
        Protected Overrides Sub OnLayout()
            Dim DeleteUser As Long = CLng(Properties("FinancialDocument_Delete_User_ID").Value)

            If DeleteUser <> 0 Then
                Dim DeleteUserText As String = Portal.Cache.GetItemTextMedium(DeleteUser)
                If DeleteUserText <> "" Then
                    Host.AddHistoryEntry("DeleteUser", GetCaptionByKey("*_RecycleBin_User_ID") & ": " & DeleteUserText, "msgbox2", 0, "", False, 0, 0)
                End If
            End If

            Dim DeleteReason As String = CStr(Properties("FinancialDocument_DeleteReason").Value)

            If DeleteReason <> "" Then
                Host.AddHistoryEntry("DeleteReason", GetCaptionByKey("*Document_DeleteReason") & ": " & DeleteReason, "msgbox2", 0, "", False, 0, 0)
            End If

            Dim DeleteDate As Date = CDate(Properties("FinancialDocument_DateDelete").Value)

            ' A date equal to the type's default value counts as not set, so no delete-date entry
            ' is added.
            If DeleteDate <> Nothing Then
                Host.AddHistoryEntry("DeleteDate", GetCaptionByKey("*Document_DateDelete") & ": " & DeleteDate.ToString("D"), "msgbox2", 0, "", False, 0, 0)
            End If
            If IsDeletedToRecycleBin() Then
                For Each ctl As BW2Browser.Forms.Control In Host.GetControls
                    If TypeOf ctl Is TreeGrid Then
                        Dim grid As TreeGrid = CType(ctl, TreeGrid)
                        If grid.IsGridShowingDocuments() Then
                            grid.ReadOnly = True
                        End If
                    End If
                Next
            End If
        End Sub

        Protected Overrides Sub OnLayoutComplete()
            MyBase.OnLayoutComplete()
            ' For new documents only, the company and site are prefilled from the company selector
            ' when the user has Financials permission for both.
            If ID = 0 AndAlso KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance.Enabled Then
                Dim module_prefix As String = "Financial"
                Dim currentCompanySelectorCache As KnowledgeDesktopUtils.CurrentCompanySelectorCache = KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance
                Dim currentCompanyId As Integer = currentCompanySelectorCache.CurrentUserCompany
                Dim currentCompanySiteId As Integer = currentCompanySelectorCache.CurrentUserCompanySite
                If currentCompanySelectorCache.DoesUserHaveCompanyPermission(currentCompanyId, module_prefix) And currentCompanySelectorCache.DoesUserHaveCompanySitePermission(currentCompanySiteId, module_prefix) Then
                    Properties(module_prefix & "Document_Company_ID").Value = currentCompanyId
                    Properties(module_prefix & "Document_CompanySite_ID").Value = currentCompanySiteId
                End If
            End If
        End Sub

        Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
            MyBase.OnPropertyChanged(sender, OldValue)
            Select Case sender.Name
                ' A company change reloads the accounting periods and re-reserves a number for the
                ' new company.
                Case "FinancialDocument_Company_ID"
                    m_CompanyAccountingPeriods = New AccountingPeriods(CompanyId)
                    SetAutoNumber()
                Case "FinancialDocument_Number"
                    ' Once a saved document's number changes, the company is locked, matching
                    ' SetReadOnly.
                    If Me.ID <> 0 Then
                        Me.Properties("FinancialDocument_Company_ID").ReadOnly = True
                    End If
            End Select
        End Sub

        Protected Overrides Sub OnPropertyValidate(ByVal sender As BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
            MyBase.OnPropertyValidate(sender, NewValue, cancel)
            Select Case sender.Name
                Case "FinancialDocument_Provisional"
                    ' Setting Provisional on a saved, editable document is refused if any of its
                    ' items is already in VAT accounting. The check is skipped while a menu action
                    ' runs.
                    If CBool(NewValue) AndAlso Me.ID <> 0 AndAlso Not Me.ReadOnly AndAlso Not m_OnCopying Then
                        If CInt(Portal.GetSQLValue("SELECT COUNT(*) FROM terpFinancialDocumentsItems WHERE FinancialDocumentItem_FinancialDocument_ID=" & Me.ID & " AND FinancialDocumentItem_FinancialTransfer_ID IS NOT NULL")) > 0 Then
                            Me.MsgBox("ErrorVATAccounting", "Prime", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing, "")
                            cancel = True
                        End If
                    End If

            End Select
        End Sub

        ''' <summary>
        ''' Hook that derived documents can override to forbid saving; in this class it returns True
        ''' unconditionally.
        ''' </summary>
        Protected Overridable Function CanSave() As Boolean
            Return True
        End Function

        Protected Overrides Sub OnSaveInternal(ByVal dbs As DBScript, ByVal propertyResolver As Hashtable)
            MyBase.OnSaveInternal(dbs, propertyResolver)

            If Me.ID <> 0 Then
                ' When a check fails, its mark comes back as the Mark of a PelriVexException,
                ' which the callers map to messages. The empty mark at the end keeps later checks
                ' from being attributed to DocumentDate.
                dbs.AddMark("FinancialAccounts")
                ' Fails for an item whose financial account has item security active but no
                ' security setting linking it to the document's company, so such accounts cannot
                ' be booked for that company.
                dbs.AddCheck(CheckType.Empty, "SELECT FinancialDocumentItem_FinancialAccount_ID" & _
                             " FROM terpFinancialDocumentsItems" & _
                             " INNER JOIN terpFinancialAccounts ON FinancialAccount_ID=FinancialDocumentItem_FinancialAccount_ID" & _
                             " WHERE (FinancialDocumentItem_FinancialDocument_ID=" & CStr(Me.ID) & ")" & _
                             " AND (FinancialAccount_ItemSecurityActive=1" & _
                             " AND NOT EXISTS (SELECT * FROM terpItemsSecuritySettings WHERE ItemSecuritySetting_BOID = " & Portal.GetItemIDbyGUID("cb143c50-ef3d-4b04-aafa-86d00e311519") & _
                             " AND ItemSecuritySetting_Item_ID=FinancialAccount_ID" & _
                             " AND ItemSecuritySetting_Related_Item_ID=" & CStr(CLng(Me.Properties("FinancialDocument_Company_ID").Value)) & "))")
            End If

            ' Every business object except the one with this GUID gets a closed-period check on
            ' the document date and company, using the SQL template.
            If Me.BusinessObject.GUID <> "e35e0fb9-e48e-459d-8bf9-e26080229e18" Then
                dbs.AddMark("DocumentDate")
                dbs.AddCheck(CheckType.Empty, Me.ReplaceSQL("[{SQLTemplate.FinancialDocuments.SelectOpeningDocumentsWithClosedPeriod(FDCompany=" & CLng(Me.Properties("FinancialDocument_Company_ID").Value) & ", FDDate=" & BusinessProperty.GetTimeStamp(DocumentDate, DateFormat.ShortDate) & ")}]", True, Nothing, False))
            End If
            dbs.AddMark("")

        End Sub

        ''' <summary>
        ''' Returns the company's currency ID, or the base currency when no company is set or the
        ''' lookup throws.
        ''' </summary>
        Public Function GetCompanyCurrency() As Long
            Dim result As Long
            Dim currencyCalculator As ICurrencyCalculator = CurrencyCalculatorFactory.Instance
            Try
                Dim selectedCompanyId As Long = CLng(Properties("FinancialDocument_Company_ID").Value)
                If selectedCompanyId = 0 Then
                    result = currencyCalculator.BaseCurrency.Id
                Else
                    result = currencyCalculator.GetCompanyCurrency(selectedCompanyId).Id
                End If
            Catch
                result = currencyCalculator.BaseCurrency.Id
            End Try

            Return result
        End Function


        ''' <summary>
        ''' For new documents, the number resolves from the company's own number range at save time.
        ''' Example: for company 3 the filter reads Number_Item_ID=3; a company of 0 uses
        ''' Number_Item_ID=0.
        ''' </summary>
        Protected Overridable Sub SetAutoNumber()
            If ID = 0 Then ' set auto number only for new document
                With Me.Properties("FinancialDocument_Number")
                    .ManagedValue = New ResolveAutoNumber("tbw2Numbers", "Number_Next", "Number_Filter='FinancialDocument_Number_Div' AND Number_Item_ID=" & CLng(Me.Properties("FinancialDocument_Company_ID").Value))
                    .AllowManagedUpdate = True
                End With
            End If
        End Sub

        ''' <summary>
        ''' Always reports that a source document cannot be deleted from an attachment.
        ''' </summary>
        Public Function CanDeleteSourceDocument(ByVal documentID As Long) As Boolean Implements BusinessSuite.Documents.IAttachmentAccountingSourceDocument.CanDeleteSourceDocument
            Return False
        End Function
#End Region


        ''' <summary>
        ''' status definitions for financial documents
        ''' </summary>
        Public Class FinancialDocumentStatus

            ''' <summary>
            ''' GUID constants for the two statuses; ID_Class maps each of them to a portal ID
            ''' through a field with the same name.
            ''' </summary>
            Public Class GUID
                Public Const InProcess As String = "9e43aa3e-211e-4534-8f40-f218237ee0f1"
                Public Const Released As String = "430af064-8fd8-41da-8d73-d327af625986"

            End Class

            Public Class ID_Class

                ''' <summary>
                ''' Filled by reflection in the constructor: each string constant of the type passed
                ''' in sets the ID_Class field with the same name, if such a field exists, to that
                ''' GUID's item ID.
                ''' </summary>
                Public ReadOnly InProcess As Long
                Public ReadOnly Released As Long

                Friend Sub New(ByVal p As Portal, ByVal t As Type)

                    Dim fi As FieldInfo() = t.GetFields

                    For Each f As FieldInfo In fi
                        If f.FieldType Is GetType(String) Then
                            Dim fx As FieldInfo = Me.GetType().GetField(f.Name)
                            If fx IsNot Nothing Then
                                fx.SetValue(Me, p.GetItemIDbyGUID(CStr(f.GetValue(Nothing))))
                            End If
                        End If
                    Next

                End Sub

            End Class

            ''' <summary>
            ''' Built lazily on first access from the current portal and cached for all later calls,
            ''' so the IDs come from whichever portal was current at that time.
            ''' </summary>
            Private Shared m_ID As ID_Class

            Public Shared ReadOnly Property ID As ID_Class
                <System.Diagnostics.DebuggerStepThrough()>
                Get
                    If m_ID Is Nothing Then m_ID = New ID_Class(BW2Browser.Portal.CurrentInstance, GetType(FinancialDocumentStatus.GUID))
                    Return m_ID
                End Get
            End Property

        End Class

    End Class
End Namespace
