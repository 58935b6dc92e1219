' Holds the shared behaviour of sales documents: status changes, read-only rules, the line tree
' grid, the print preview and several shared actions that work on a selection of documents. Status
' changes write the status and edit-status dimension properties, then call SetReadOnly, which
' locks the form from those same values, and then save. In the line grid, a drag-drop is checked
' for discount placement and tax-code consistency, and the include-in-sum flag is updated. The
' drop then sets handleDropDownFlag, so the next item-updated server event recalculates the
' document amounts once. OnCreate builds the per-line-type menu entries that the grid's new-item
' query looks up later. OnLayout initialises the report controller before any preview is
' generated.
Imports System.Collections.Generic
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Infos
Imports Nortavex.Business
Imports Nortavex.ObjectModel
Imports Nortavex.Diagnostics.Extensions
Imports Nortavex.DocumentServer
Imports System.Threading.Tasks
Imports System.Runtime.CompilerServices
Imports Nortavex.BW2Client.Extensions
Imports Nortavex.Business.Sales
Imports Nortavex.Business.Sales.Documents
Imports Nortavex.Business.SalesPurchase.Documents
Imports OblaTec.BusinessSuite.Reports
Namespace Sales.Documents
''' <summary>
''' Abstract base for concrete sales document types. Subclasses can override IsReportRequired,
''' IsRelatedToSalesControlling, CreatePreviewReportEngine and PrintDeliverableDocument to change
''' report, controlling and delivery behaviour.
''' </summary>
<System.ComponentModel.Description("Base class Salesdocuments.")> _
Public MustInherit Class DocumentBase
    Inherits BusinessSuite.SalesPurchaseBase.Documents.DocumentBase

    ''' <summary>
    ''' Exposes the fixed sales-document status values both as GUID constants and as the item IDs
    ''' those GUIDs resolve to in the current portal.
    ''' </summary>
    Public Class DocumentStatus
        ''' <summary>
        ''' Lazily built on first access from Portal.CurrentInstance and cached in a shared field.
        ''' Nothing in this class resets it, so the IDs resolved first are reused by every document
        ''' in the process.
        ''' </summary>
        Public Shared ReadOnly Property ID As ID_Class
            <DebuggerStepThrough()> Get
                If m_ID Is Nothing Then m_ID = New ID_Class(Portal.CurrentInstance, GetType(GUID))
                Return m_ID
            End Get
        End Property
        ''' <summary>
        ''' Holds one Long per status. Each field is filled by reflection from the GUID constant
        ''' with the same name.
        ''' </summary>
        Public Class ID_Class
            ''' <summary>
            ''' For each public String field of the given type, finds the same-named field on this
            ''' class and stores the portal's item ID for that GUID. Names with no counterpart are
            ''' skipped, so a new status needs a matching name in both classes.
            ''' </summary>
            Friend Sub New(ByVal p As Portal, ByVal t As System.Type)
                ' The constants of the GUID class appear as public shared fields, so GetFields
                ' returns them and GetValue(Nothing) reads their values.
                Dim fis() As System.Reflection.FieldInfo = t.GetFields
                Dim pFI As System.Reflection.FieldInfo
                For Each fi As System.Reflection.FieldInfo In fis
                    If fi.FieldType Is GetType(String) Then
                        pFI = Me.GetType().GetField(fi.Name)
                        ' Reflection can set these ReadOnly fields because it runs inside the
                        ' constructor. A field with no matching GUID constant keeps its default of
                        ' 0.
                        If Not pFI Is Nothing Then pFI.SetValue(Me, p.GetItemIDbyGUID(CStr(fi.GetValue(Nothing))))
                    End If
                Next

            End Sub
            ''' <summary>
            ''' Field names must match the constant names in GUID exactly; SetReadOnly and the
            ''' status setters compare against these values.
            ''' </summary>
            Public ReadOnly InProcess As Long, Storno As Long, SentToDebtor As Long, InDebtor As Long, Closed As Long
        End Class
        ''' <summary>
        ''' Status keys used only as input for ID_Class. Their names are the lookup keys, so
        ''' renaming one here without renaming the matching ID_Class field leaves that ID at 0.
        ''' </summary>
        Public Class GUID
            Public Const InProcess As String = "604cd82a-a07c-4b43-aca3-10ee38fbbf1a" ' im Bearbeitung	
            Public Const Storno As String = "b0e23db1-7bf4-46d8-a375-5d59ff5d280b" ' stornierung	
            Public Const SentToDebtor As String = "48a3b928-93c2-4c29-a0ce-f0d9a8b643ba" ' an Debitor verschickt
            Public Const InDebtor As String = "dc47d658-b927-4643-8244-f166baed424a" ' vom Debitor bestätigt
            Public Const Closed As String = "b255a3d1-216c-43ec-9466-9b1942cd32de" ' abgeschlossen
        End Class
        ''' <summary>
        ''' Backing cache for ID; stays Nothing until the first read.
        ''' </summary>
        Private Shared m_ID As ID_Class
    End Class
    ''' <summary>
    ''' Trace source used by the delivery methods for progress, summary and failure messages.
    ''' </summary>
    Private Shared ReadOnly ts As TraceSource = New TraceSource("Business.Logistics")
    ''' <summary>
    ''' Defines the display order of line types in the grid's new-item menu. The comparer in
    ''' OnControlEvent puts these GUIDs first, in this order, ahead of any line type not in the
    ''' list.
    ''' </summary>
    Private Shared ReadOnly documentLinesGuids As List(Of String) = New List(Of String) From {
        Constants.Sales.Objects.ProductLine.Guid,
        Constants.Sales.Objects.TextLine.Guid,
        Constants.Sales.Objects.SubtotalLine.Guid,
        Constants.Sales.Objects.SubtotalDiscountLine.Guid,
        Constants.Sales.Objects.DocumentDiscountLine.Guid,
        Constants.Sales.Objects.PageBreakLine.Guid
        }
    ''' <summary>
    ''' Business object IDs whose documents must always have a report chosen. IsReportRequired also
    ''' accepts several groups beyond this set.
    ''' </summary>
    Private Shared ReadOnly ReportRequiredDocumentBoids As HashSet(Of Long) =
            New HashSet(Of Long) From {
            Constants.Sales.Objects.Quote.Id,
            Constants.Sales.Objects.Order.Id,
            Constants.Sales.Objects.Contract.Id,
            Constants.Sales.Objects.VersionedContract.Id,
            Constants.Sales.Objects.DeliveryNote.Id,
            Constants.Sales.Objects.CreditNote.Id,
            Constants.Sales.Objects.Reminder.Id,
            Constants.CustomerServices.Objects.RentalNote.Id,
            Constants.Sales.Objects.Invoice.Id
            }

    ''' <summary>
    ''' Filled in OnCreate from the Lines group and sorted in place each time the grid asks for
    ''' new-item members.
    ''' </summary>
    Private documentLinesBOs As List(Of BusinessObjectInfo) = New List(Of BusinessObjectInfo)
    ''' <summary>
    ''' Key prefix for the per-line-type create menus. OnMenuItemClick strips it to recover the line
    ''' business object GUID.
    ''' </summary>
    Private Const CreateMenuItemPrefix As String = "createitem_"

    ''' <summary>
    ''' Resolved from the container only on first use (in OnLayout), once per document instance;
    ''' GeneratePreview relies on it being initialised there.
    ''' </summary>
    Private salesDocumentReportController As Lazy(Of ISalesDocumentReportController) _
        = New Lazy(Of ISalesDocumentReportController)(Function() Nortavex.ContainerFactory.GetItem(Of ISalesDocumentReportController)())

    ''' <summary>
    ''' Property names of the address editors. Their page captions get a "(*)" marker whenever the
    ''' property holds a value.
    ''' </summary>
    Private ReadOnly addressContolsPropertyNames As List(Of String) = New List(Of String) From {
        "SalesDocument_AddressDocumentTo",
        "SalesDocument_AddressDeliveryNoteTo",
        "SalesDocument_AddressInvoiceTo",
        "SalesDocument_AddressDocumentCopyTo"
        }

    ''' <summary>
    ''' Set after a drop has passed validation. The next OnServerEventItemUpdated clears it and may
    ''' recalculate the document amounts.
    ''' </summary>
    Private handleDropDownFlag As Boolean
    ''' <summary>
    ''' Set by the grid's Outdent menu event and read by the next DragDrop to decide the new parent.
    ''' Every DragDrop clears it again, whatever the result.
    ''' </summary>
    Private outdentFlag As Boolean

    ''' <summary>
    ''' Adds the priority and flag dimension change actions to an existing "propertychange" menu. If
    ''' the menu has no such entry, nothing is added.
    ''' </summary>
    Public Shared Sub OnAddActionsMenu(ByVal sharedactions As BusinessObjects.SharedActions, ByVal ItemID As Long, ByVal boi As Infos.BusinessObjectInfo)
        If sharedactions.MenuItem.KeyExists("propertychange") Then
            Dim pcmenu As MenuItem = sharedactions.MenuItem.Item("propertychange")
            Dim addactions() As Tools.PropertyChangeActionInfo = {New PropertyChangeActionInfo(), New PropertyChangeActionInfo("SalesDocument_Priority_Dimension_ID", PropertyChangeActionInfo.ExpansionMode.LoadFromCache), New PropertyChangeActionInfo("SalesDocument_Flag_Dimension_ID", PropertyChangeActionInfo.ExpansionMode.LoadFromCache)}
            sharedactions.AddPropertyChangeActions(pcmenu, ItemID, boi, addactions)
        End If
    End Sub
    Public ReadOnly Property EditStatusId As Long
        Get
            Return Properties("SalesDocument_Edit_Status_Dimension_ID").ValueAsInt64
        End Get
    End Property
    ''' <summary>
    ''' Read as Int32; used in delivery messages, background progress lines and the clipboard copy.
    ''' </summary>
    Public ReadOnly Property SalesDocumentNumber As Integer
        Get
            Return Properties("SalesDocument_Number").ValueAsInt32
        End Get
    End Property

    Public ReadOnly Property ResponsibleEmployeeId As Long
        Get
            Return Properties("SalesDocument_Personnel_ID").ValueAsInt64
        End Get
    End Property

    ''' <summary>
    ''' While sub-requests are suppressed, the account-based defaults of the base class are skipped
    ''' entirely.
    ''' </summary>
    Protected Overrides Sub SetDefaultValuesAccountRelated()
        If SuppressSubRequests Then
            Return
        End If
        MyBase.SetDefaultValuesAccountRelated()
    End Sub

    ''' <summary>
    ''' The base properties are applied first; the sales-specific ones below run only when an
    ''' account is set and its table is loaded.
    ''' </summary>
    Protected Overrides Sub SetAccountRelatedProperties()
        MyBase.SetAccountRelatedProperties()
        If SuppressSubRequests Then
            Return
        End If
        If AccountId = 0 OrElse AccountTable Is Nothing Then
            Return
        End If
        ' The Int64 is converted to Boolean, so a price group ID of 0 counts as False and leaves
        ' the document's value unchanged; any nonzero ID is copied.
        If AccountTable.GetValueAsInt64(0, "Account_Sales_PrizeGroup_Dimension_ID") Then
            Properties("SalesDocument_PrizeGroup_Dimension_ID").ManagedValue =
                AccountTable.GetValue(0, "Account_Sales_PrizeGroup_Dimension_ID")
        End If
        ' The controlling person comes from the account only when the registry switch is on, the
        ' document belongs to a controlling-related group and the account has a sales person
        ' (nonzero ID).
        If Constants.Sales.Registry.SetDefaultSalesControllingPerson.Value AndAlso IsRelatedToSalesControlling() AndAlso AccountTable.
            GetValueAsInt64(0, "Account_Sales_Personnel_ID") Then
            Properties("SalesDocument_Controlling_Personnel_ID").Value = AccountTable.GetValueAsInt64(0, "Account_Sales_Personnel_ID")
        End If
    End Sub

    ''' <summary>
    ''' Converts this document into a new document of the requested type. The conversion returns the
    ''' new item's ID, and this form is hidden and closed before the new document is opened and
    ''' shown.
    ''' </summary>
    Public Overrides Sub CopyDocument(ByVal documentGuid As String, Optional ByVal AccountID As Long = 0, Optional ByVal ProjectId As Long = 0, Optional ByVal RecalculatePrices As Boolean = False)
        Dim newdoctype As SalesDocumentCopyConversion = New SalesDocumentCopyConversion(Application, Portal, BusinessObject.GUID, documentGuid, AccountID, ProjectId, RecalculatePrices)
        Dim newItemID As String = newdoctype.ConvertDocuments({ID}, Nothing, Nothing)
        Hide()
        Close()
        Portal.CurrentInstance.OpenItem(newItemID).Show()
    End Sub
    ''' <summary>
    ''' Reverses clearing payments for the selected related items. It returns silently when there is
    ''' no calling item or no selection. Interactive sessions must confirm once in general, and once
    ''' more when the service reports documents that would be deleted. Non-interactive runs go
    ''' straight to the service.
    ''' </summary>
    <CallableAction(CallableActionMode.SharedAction)>
    Public Shared Sub UndoClearingPayment(ByVal aci As ActionCallerInfo)
        Dim item As BusinessItem = aci.GetCallingBusinessItem()
        If item Is Nothing Then
            Return
        End If
        If aci.RelatedItemIDRange.Length = 0 Then
            Return
        End If
        If item.Portal.Application.Interactive Then
            If item.Ask(Of OblaTec.BW2Browser.IInteractive)(OkCancelResult.Ok, "ExplanationUndoSalesClearingPayment", "ClearingPayment") = OkCancelResult.Cancel Then
                Return
            End If
        End If

        Dim items As IEnumerable(Of Long) = aci.RelatedItemIDRange
        Dim service As Nortavex.Business.Finance.Clearing.IDebtorClearingService = Nortavex.ContainerFactory.GetItem(Of Nortavex.Business.Finance.Clearing.IDebtorClearingService)()
        If item.Portal.Application.Interactive Then
            ' The second confirmation appears only when the undo would delete documents; otherwise
            ' one confirmation is enough.
            If service.GetUndoClearingPaymentHasDocumentsToDelete(items) Then
                If item.Ask(Of OblaTec.BW2Browser.IInteractive)(OkCancelResult.Ok, "TransferredDocumentsUndoClearingPaymentWarning", "ClearingPayment") = OkCancelResult.Cancel Then
                    Return
                End If
            End If
        End If
        service.UndoClearingPayment(items)
    End Sub
    ''' <summary>
    ''' Returns a document to editing. The hook runs before the status is changed, and SetReadOnly
    ''' recomputes the lock from the new values before saving.
    ''' </summary>
    <CallableAction(CallableActionMode.None)>
    Public Sub SetStatusChanged()
        OnBeforeSetEditableStatus()
        SetStatusForChanged()
        SetReadOnly()
        Save()
    End Sub
    ''' <summary>
    ''' Sets status InProcess and edit status Editing. With these values SetReadOnly reaches its
    ''' last branch, so the base class decides the lock.
    ''' </summary>
    Public Sub SetStatusForChanged()
        Properties(Prefix & "Document_Status_Dimension_ID").ManagedValue = DocumentStatus.ID.InProcess
        Properties(Prefix & "Document_Edit_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.DocumentEditStatus.ID.Editing
    End Sub
    <CallableAction(CallableActionMode.None)>
    Public Sub SetStatusSentToDebtor()
        SetStatusForSentToDebtor()
        SetReadOnly()
        Save()
    End Sub

    ''' <summary>
    ''' When the registry does not ask for a check before transfer, the Checking stage is skipped
    ''' and the document goes straight to accepted-by-debtor.
    ''' </summary>
    Public Sub SetStatusForSentToDebtor()
        If Not Constants.Sales.Registry.CheckDocumentBeforeTransferToDebtors.Value Then
            SetStatusForAcceptedByDebtor()
            Return
        End If
        Properties(Prefix & "Document_Status_Dimension_ID").ManagedValue = DocumentStatus.ID.SentToDebtor
        Properties(Prefix & "Document_Edit_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.DocumentEditStatus.ID.Checking
    End Sub
    <CallableAction(CallableActionMode.None)>
    Public Sub SetStatusAcceptedByDebtor()
        SetStatusForAcceptedByDebtor()
        SetReadOnly()
        Save()
    End Sub

    ''' <summary>
    ''' Acceptance sets three values at once: status InDebtor, edit status Released and invoice
    ''' status Complete.
    ''' </summary>
    Private Sub SetStatusForAcceptedByDebtor()
        Properties(Prefix & "Document_Status_Dimension_ID").ManagedValue = DocumentStatus.ID.InDebtor
        Properties(Prefix & "Document_Edit_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.DocumentEditStatus.ID.Released
        Properties(Prefix & "Document_Invoice_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.InvoiceStatus.ID.Complete
    End Sub
    ''' <summary>
    ''' Only the status dimension changes here. If the edit status is still Editing, SetReadOnly's
    ''' second branch locks the form anyway, because the status is now Storno.
    ''' </summary>
    <CallableAction(CallableActionMode.None)>
    Public Sub SetStatusStorno()
        Properties(Prefix & "Document_Status_Dimension_ID").ManagedValue = DocumentStatus.ID.Storno
        SetReadOnly()
        Save()
    End Sub
    ''' <summary>
    ''' Asks for confirmation first and does nothing if the user declines. Only the status becomes
    ''' Closed; the edit status is left as it was.
    ''' </summary>
    <CallableAction(CallableActionMode.None)>
    Public Sub SetStatusClosed()
        If Not ActionCallerInfo.IsToInvokeMsgBox("ReallySetStatusClosed", "Action", MessageBoxStyle.Question) Then Exit Sub
        Properties("SalesDocument_Status_Dimension_ID").ManagedValue = DocumentStatus.ID.Closed
        SetReadOnly()
        Save()
    End Sub
    ''' <summary>
    ''' Same confirmation as SetStatusClosed, but it also closes the edit status, so SetReadOnly
    ''' takes its first branch.
    ''' </summary>
    <CallableAction(CallableActionMode.None)>
    Public Sub SetStatusAndEditStatusClosed()
        If Not ActionCallerInfo.IsToInvokeMsgBox("ReallySetStatusClosed", "Action", MessageBoxStyle.Question) Then Exit Sub
        Properties("SalesDocument_Status_Dimension_ID").ManagedValue = DocumentStatus.ID.Closed
        Properties(Prefix & "Document_Edit_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.DocumentEditStatus.ID.Closed
        SetReadOnly()
        Save()
    End Sub

    ''' <summary>
    ''' Opens a dialog for a new line whose drop-target properties give its position. With a visible
    ''' form and a selected subtotal row, the line goes into that subtotal with a node order 100
    ''' below the smallest root order (root orders 100 and 200 give 0). With another row selected,
    ''' it becomes a sibling at that row's node order. When the form is not visible, it is appended
    ''' at the largest root order plus 100, with step 1. With no selected row, no position is set.
    ''' </summary>
    <CallableAction(CallableActionMode.None)>
    Public Overrides Sub AddDocumentItems()
        Dim Child As BusinessItem = CreateItem("22d8c0fb-6c19-4347-8e1d-049e13f1a050")
        If Visible Then
            Dim tg As TreeGrid = Host.Control("TGSalesDocumentItems")
            Dim itemID As Long = tg.SelectedItemID
            Dim boID As Long = tg.SelectedItemBOID
            If Not itemID = 0 Then
                If boID = Portal.GetItemIDbyGUID(GUID_SALES_LINE_SUBTOTAL) Then
                    Child.Properties("Runtime_DropTarget_ID").ManagedValue = itemID
                    Child.Properties("Runtime_DropTarget_NodeOrder").ManagedValue = CDec(GetSQLValue("SELECT MIN(SalesDocumentItem_NodeOrder) FROM terpSalesDocumentsItems WHERE SalesDocumentItem_SalesDocument_ID=" & ID & " AND SalesDocumentItem_Parent_SalesDocumentItem_ID IS NULL")) - 100
                Else
                    itemID = tg.InnerTable.GetValue("SalesDocumentItem_Parent_SalesDocumentItem_ID")
                    Child.Properties("Runtime_DropTarget_ID").ManagedValue = itemID
                    Child.Properties("Runtime_DropTarget_NodeOrder").ManagedValue = tg.InnerTable.GetValue("SalesDocumentItem_NodeOrder")
                End If
            End If
        Else
            Child.Properties("Runtime_DropTarget_NodeOrder").ManagedValue = CDec(GetSQLValue("SELECT MAX(SalesDocumentItem_NodeOrder) FROM terpSalesDocumentsItems WHERE SalesDocumentItem_SalesDocument_ID=" & ID & " AND SalesDocumentItem_Parent_SalesDocumentItem_ID IS NULL")) + 100
            Child.Properties("Runtime_DropTarget_NodeOrderStep").ManagedValue = 1
        End If
        Child.ShowDialog()
    End Sub

    ''' <summary>
    ''' Computes contribution margins. Cost index 0 is in document currency and index 1 in company
    ''' currency, matching the order of the currency array passed to CostCalculation. For example,
    ''' an amount before tax of 1000 with purchase costs of 600 gives a covered amount of 400.
    ''' </summary>
    <CallableAction(CallableActionMode.None)>
    Public Sub CalculateAmountCovered()
        Dim costCalculation As CostCalculation = New CostCalculation(ID, CompanyId, {CurrencyId, CompanyCurrencyId})
        costCalculation.LoadAndCalculate()
        Dim totalamount As Decimal = CType(Properties("Runtime_AmountBeforeTax").Value, Decimal)
        Dim totalamountCC As Decimal = Nortavex.Business.CurrencyCalculatorFactory.Instance.ChangeToCompanyCurrency(totalamount, CurrencyId, CompanyId)

        Properties("Runtime_CoveredAmount").ManagedValue = totalamount - costCalculation.GetPurchasePriceCosts(0)
        Properties("Runtime_CoveredAmountCC").ManagedValue = totalamountCC - costCalculation.GetPurchasePriceCosts(1)

        ' The effective figures are cleared to Nothing rather than 0 when no effective costs
        ' exist, so an unknown value is not shown as a full margin.
        If costCalculation.HasEffectiveCosts() Then
            Properties("Runtime_EffectiveCoveredAmount").ManagedValue = totalamount - costCalculation.GetEffectiveCosts(0)
            Properties("Runtime_EffectiveCoveredAmountCC").ManagedValue = totalamountCC - costCalculation.GetEffectiveCosts(1)
        Else
            Properties("Runtime_EffectiveCoveredAmount").ManagedValue = Nothing
            Properties("Runtime_EffectiveCoveredAmountCC").ManagedValue = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Captures a 600 by 300 signature with a preview based on the default report, then refreshes
    ''' the form preview; that refresh happens only if the preview menu is checked.
    ''' </summary>
    <CallableAction(CallableActionMode.None)>
    Public Sub CaptureSignature()
        Dim service As BusinessSuite.Documents.CaptureSignatureService = New BusinessSuite.Documents.CaptureSignatureService(Me)
        service.CaptureSignatureWithPreview(Portal.GetItemGUIDbyID(GetDefaultReportID()), 600, 300)
        GeneratePreview()
    End Sub

    <CallableAction(CallableActionMode.None)>
    Public Sub CopyDocumentNumber()
        Clipboard.SetText(SalesDocumentNumber.ToString())
    End Sub
    ''' <summary>
    ''' Three branches. If the edit status is anything other than Editing, the form is locked. If it
    ''' is Editing but the status is Closed or Storno, the form is locked too. Otherwise the base
    ''' rules apply. The variable editstatus holds the document status, not the edit status.
    ''' </summary>
    Protected Overrides Sub SetReadOnly()
        Dim editstatus As Long = Properties(Prefix & "Document_Status_Dimension_ID").ValueAsInt64
        If Not Properties(Prefix & "Document_Edit_Status_Dimension_ID").ValueAsInt64 = SalesPurchaseBase.DocumentEditStatus.ID.Editing Then
            [ReadOnly] = True
            If Visible AndAlso Host.Control("TG" & Prefix & "DocumentItems") IsNot Nothing Then
                ' The grid follows DocumentItemsReadOnly rather than the form flag, so lines can
                ' stay editable on a locked header.
                CType(Host.Control("TG" & Prefix & "DocumentItems"), TreeGrid).ReadOnly = DocumentItemsReadOnly
                Dim fromDebtor As Boolean = editstatus = DocumentStatus.ID.InDebtor OrElse editstatus = DocumentStatus.ID.Closed
                If Menus.KeyExists("AddDocumentItems") Then
                    ' [ReadOnly] was just set to True in this branch, so this expression evaluates
                    ' to False and the add menu is disabled.
                    Menus("AddDocumentItems").Enabled = Not [ReadOnly] AndAlso Not fromDebtor
                End If
            End If
        ElseIf editstatus = DocumentStatus.ID.Closed OrElse editstatus = DocumentStatus.ID.Storno Then
            [ReadOnly] = True
            If Visible AndAlso Host.Control("TG" & Prefix & "DocumentItems") IsNot Nothing Then
                CType(Host.Control("TG" & Prefix & "DocumentItems"), TreeGrid).ReadOnly = DocumentItemsReadOnly
            End If
        Else
            MyBase.SetReadOnly()
            ' The total amount is locked while an electronic payment is linked, that is, whenever
            ' that property holds a non-Nothing value.
            Properties("SalesDocument_AmountTotal").ReadOnly = Not Properties("SalesDocument_ElectronicPayment_ID").Value Is Nothing
        End If
    End Sub

    Public Function CreateDocumentItem() As BusinessItem
        Return CreateItem(GUID_SALES_LINE_PRODUCT)
    End Function
    ''' <summary>
    ''' Builds the SQL filters for the lookup lists of company, site, account and tax code. The
    ''' company must be active and allowed for the Sales role. The site must belong to the selected
    ''' company, or to any company while the company is 0.
    ''' </summary>
    Protected Overrides Sub SetUserValidationRulesSQL()
        MyBase.SetUserValidationRulesSQL()

        Properties(Prefix & "Document_Company_ID").UserValidationRuleSQL = "([{SQLTemplate.Company.WhereAllowROLE(ROLE=Sales)}]) AND Company_Active = 1"

        Dim c As String = Prefix & "Document_Company_ID"
        Properties(Prefix & "Document_CompanySite_ID").UserValidationRuleSQL = "([{" & c & "}]=0 OR CompanySite_Company_ID = [{" & c & "}]) AND " &
                "([{SQLTemplate.CompanySite.WhereAllowROLE(ROLE=Sales)}]) AND EXISTS (SELECT 1 FROM terpCompanies WHERE Company_Active = 1 AND" &
                " Company_ID = CompanySite_Company_ID)"
        ' In VB, CInt(True) is -1. When the registry flag is set, the rule reads "(-1=0 OR ...)"
        ' and only accounts with the given sales status pass. When the flag is cleared, "0=0" lets
        ' every account through.
        Properties("SalesDocument_Account_ID").UserValidationRuleSQL = "(" & CStr(CInt(Portal.RegistryEntryBoolean("3747ba6e-e251-4d1d-8728-6dd87a5eabde"))) & "=0 OR Account_Sales_Status_Dimension_ID=[{GetItemIDByGuid(5b76ca86-0780-4448-934a-56521466aa0c)}])"
        ' Tax codes must be of one fixed tax type and active. They must also either have no
        ' company filter, or have a security setting that links them to the document's company.
        Properties("SalesDocument_Taxcode_ID").UserValidationRuleSQL = "Taxcode_TaxType_Dimension_ID = [{GetItemIDByGuid(0723cf57-8da7-4be5-b6e0-fc265fb0cd37)}] AND (Taxcode_CompanyRelationFilterActive=0 OR EXISTS (SELECT 1 FROM terpItemsSecuritySettings WHERE ItemSecuritySetting_Item_ID = Taxcode_ID AND ItemSecuritySetting_BOID = [{GetItemIDByGuid(cb143c50-ef3d-4b04-aafa-86d00e311519)}] AND ItemSecuritySetting_Related_Item_ID = 0[{SalesDocument_Company_ID}])) AND Taxcode_Active=1" 'nicht storniert
    End Sub

    ''' <summary>
    ''' Returns true if the current document type requires a previous selected report.
    ''' </summary>
    Protected Overridable ReadOnly Property IsReportRequired As Boolean
        Get
            ' The fixed set is checked first; after that, membership in the invoice, credit-note
            ' and order groups also makes a report mandatory.
            If ReportRequiredDocumentBoids.Contains(UniqueId.Boid) Then Return True
            If Constants.Sales.Groups.Invoices.IsMember(UniqueId.Boid) OrElse Constants.Purchase.Groups.Invoices.IsMember(UniqueId.Boid) OrElse Constants.Sales.Groups.CreditNotes.IsMember(UniqueId.Boid) OrElse Constants.Sales.Groups.Orders.IsMember(UniqueId.Boid) OrElse Constants.Sales.Groups.CreditNotes.IsMember(UniqueId.Boid) Then Return True
            Return False
        End Get
    End Property


    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()

        ' Failures while deciding whether a report is required are swallowed, so document creation
        ' goes on without making the report mandatory.
        Try
            If IsReportRequired Then
                Properties(Prefix & "Document_Report_ID").RequiresValue = True
            End If
        Catch
        End Try

        ' Runtime-only margin properties; CalculateAmountCovered fills them and server update
        ' events reset them.
        Properties.Add("Runtime_CoveredAmount", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True)
        Properties.Add("Runtime_CoveredAmountCC", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True)
        Properties.Add("Runtime_EffectiveCoveredAmount", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True)
        Properties.Add("Runtime_EffectiveCoveredAmountCC", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True)

        ' A parent's account is taken over only for a new, unsaved document whose parent is still
        ' open.
        If Not Parent Is Nothing AndAlso Not Parent.IsClosed AndAlso ID = 0 Then
            TrySetDefaultValue("Account_ID", Properties("SalesDocument_Account_ID"))
        End If

        If Constants.Sales.Registry.SetDefaultSalesControllingPerson.Value AndAlso IsRelatedToSalesControlling() Then
            Properties("SalesDocument_Controlling_Personnel_ID").RequiresValue = True
        End If

        ' Loads the line types before creating one menu per type. The QueryNewItemMember handling
        ' looks these menus up by prefix and GUID, so they must exist before the grid asks for
        ' them.
        documentLinesBOs = GetLinesBOInfos()

        For Each line As BusinessObjectInfo In documentLinesBOs
            Menus.Add(CreateMenuItemPrefix & line.GUID, line.CaptionKey, line.PictureKey, "")
        Next

    End Sub

    ''' <summary>
    ''' Switching the grid to separate new-item icons enables the custom new-item member list in
    ''' OnControlEvent. The preview toggle is created only once, and its initial checked state comes
    ''' from the registry.
    ''' </summary>
    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()
        Dim tg As TreeGrid = Host.Control("TG" & Prefix & "DocumentItems")
        If tg IsNot Nothing Then
            tg.ShowTBNewAsSeparateIcons = True
        End If
        If Not Menus.KeyExists("PreviewVisibleControl") Then
            Dim activePreview As Boolean = Constants.Sales.Registry.ActivePreview.Value
            Menus.Add("PreviewVisibleControl", CheckBoxMenuItem.CheckBoxStyle.CheckBox, activePreview, "Preview", "genpreview", "")
            AddHandler Menus("PreviewVisibleControl").OnClick, AddressOf OnUpdatedPreviewVisibility
        End If
        salesDocumentReportController.Value.Init(Me)
    End Sub

    ''' <summary>
    ''' Does nothing unless the preview toggle exists and is checked; every caller can therefore
    ''' call it without checking first.
    ''' </summary>
    Protected Sub GeneratePreview()
        If Not Menus.KeyExists("PreviewVisibleControl") OrElse Not Menus("PreviewVisibleControl").Checked Then
            Return
        End If
        salesDocumentReportController.Value.GeneratePreview()
    End Sub
    ''' <summary>
    '''   Creates the report engine that can be used to generate a preview for this document. By
    '''   default the preview report engine uses the related report id delivered by
    '''   <see cref="GetDefaultReportID">GetDefaultReportID</see>.
    ''' </summary>
    ''' <returns>A configured report engine instance or nothing</returns>
    Public Overridable Function CreatePreviewReportEngine() As ReportEngine
        ' Returns Nothing when no default report is set (ID 0) or when running the report fails. A
        ' partly built engine is disposed first, so the caller only ever owns a working engine.
        Dim defaultReportID As Long = GetDefaultReportID()
        If defaultReportID = 0 Then
            Return Nothing
        End If
        Dim reportEngine As ReportEngine = Nothing
        Try
            reportEngine = New ReportEngine(Me, defaultReportID)
            reportEngine.RunReport()
        Catch ex As Exception
            Portal.Trace.Log($"An error occurred while generate the report{ex.Message}")
            reportEngine?.Dispose()
            reportEngine = Nothing
        End Try
        Return reportEngine
    End Function
    ''' <summary>
    ''' A new, unsaved document (ID 0) cannot be previewed, so in that case the preview is hidden
    ''' even when the toggle is checked.
    ''' </summary>
    Private Sub OnUpdatedPreviewVisibility(ByVal sender As MenuItem, ByVal Button As MouseButtons)
        If sender.Checked AndAlso Not ID = 0 Then
            GeneratePreview()
        Else
            Host.HidePreview()
        End If
    End Sub
    ''' <summary>
    ''' The preview host must exist before the first preview. The address page markers are set once
    ''' the layout has finished.
    ''' </summary>
    Protected Overrides Sub OnLayoutComplete()
        MyBase.OnLayoutComplete()
        Host.CreatePreviewHost()
        If Not ID = 0 Then
            GeneratePreview()
        End If
        ConfigureAddressPageCaption()
    End Sub

    ''' <summary>
    ''' Keys are matched with Contains and the GUID is taken from after the prefix, so "createitem_"
    ''' followed by a GUID yields that GUID. Page breaks are created through the grid and saved at
    ''' once without a dialog; every other type opens through CreateDocumentLine.
    ''' </summary>
    Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As MouseButtons)
        MyBase.OnMenuItemClick(Key, button)
        If Key.Contains(CreateMenuItemPrefix) Then
            Dim lineGuid As String = Key.Substring(CreateMenuItemPrefix.Length)
            If lineGuid.Equals(Constants.Sales.Objects.PageBreakLine.Guid) Then
                CType(Host.Control("TGSalesDocumentItems"), TreeGrid).NewItem(Portal.ConfigurationInfo.BusinessObjectInfos(Constants.Sales.Objects.PageBreakLine.Guid),
                                                                                  False).SaveAndClose()
            Else
                CreateDocumentLine(lineGuid)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Documents in the sales-documents or contracts groups take part in the controlling-person
    ''' rules.
    ''' </summary>
    Public Overridable Function IsRelatedToSalesControlling() As Boolean
        Return Constants.Sales.Groups.SalesDocuments.IsMember(BusinessObject.ID) OrElse Constants.Sales.Groups.Contracts.IsMember(BusinessObject.ID)
    End Function

    ''' <summary>
    ''' New documents in the given group get a random reference. Random.Next(1, 10000) yields 1 to
    ''' 9999, and Format pads it, so 42 becomes "0042"; "0000" never occurs.
    ''' </summary>
    Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
        MyBase.OnBeforeSave(Cancel)
        If ID = 0 AndAlso BusinessObject.IsInGroup("8210363f-3596-4130-9f0a-81dda2e99707") Then
            Dim rnd As New Random()
            Properties("SalesDocument_AdditionalReference").ManagedValue = Format(rnd.Next(1, 10000), "0000")
        End If
    End Sub
    ''' <summary>
    ''' For the main document address, the account's default document recipient is preferred. The
    ''' base lookup is used when there is no account or that account has no such contact (ID 0).
    ''' </summary>
    Protected Overrides Function GetAccountContactIdForSetAddressDocumentTo(PropAddressToPostfix As String) As Long
        If "Document".Equals(PropAddressToPostfix, StringComparison.InvariantCultureIgnoreCase) Then
            Dim documentAccountId As Long = GetAccountIdForSetAddressDocumentTo(PropAddressToPostfix)
            If documentAccountId Then
                Dim ac As Long = SalesPurchaseBase.Documents.DocumentRecipientLoader.GetDefaultDocumentRecipientContact(Portal, documentAccountId, BusinessObject.ID)
                If (ac) Then
                    Return ac
                End If
            End If
        End If
        Return MyBase.GetAccountContactIdForSetAddressDocumentTo(PropAddressToPostfix)

    End Function
    ''' <summary>
    ''' Copies the main receiver address from a source document by delegating with the "Document"
    ''' postfix.
    ''' </summary>
    Public Overridable Overloads Sub SetReceiverAddress(ByVal sourceDocument As DocumentBase)
        SetReceiverAddress(sourceDocument, "Document")
    End Sub

    ''' <summary>
    ''' The address is rebuilt from the account property only when the account or the contact
    ''' differs from the source, so an identical recipient is not reset.
    ''' </summary>
    Protected Overloads Sub SetReceiverAddress(ByVal sourceDocument As DocumentBase, ByVal postfix As String)
        If GetAccountIdForSetAddressDocumentTo(postfix) = sourceDocument.GetAccountIdForSetAddressDocumentTo(postfix) AndAlso
            GetAccountContactIdForSetAddressDocumentTo(postfix) = sourceDocument.GetAccountContactIdForSetAddressDocumentTo(postfix) Then
            Return
        End If
        SetAddressDocumentTo(Properties(Prefix & postfix & "_Account_ID"), "_Account_ID")
    End Sub

    ''' <summary>
    ''' Handles grid and editor events: target-date menu, drag-drop checks, page captions and the
    ''' new-item list. The popup handling runs before the base call, so the extra menu entry is
    ''' already in place when the base class processes the event.
    ''' </summary>
    Protected Overrides Sub OnControlEvent(ByVal sender As Forms.Control, ByVal e As ControlEventArg)
        If sender.Name = "TGSalesDocumentItems" AndAlso TypeOf e Is TreeGrid.OnShowPopupMenu Then
            Dim tg As TreeGrid = sender
            ' The target date menu is offered on an editable grid, or on a locked one when the
            ' target date may still be edited after release.
            If Not tg.ReadOnly OrElse TargetDateEditableAfterRelease() Then
                Dim menuArgs As TreeGrid.OnShowPopupMenu = DirectCast(e, TreeGrid.OnShowPopupMenu)
                If menuArgs.RowIndex > -1 AndAlso menuArgs.RowIndex < tg.InnerTable.RowCount Then
                    Dim ids As Long() = tg.GetSelectedIDs()
                    Dim canSetTargetDeliveryDate As Boolean = True
                    ' An empty selection leaves the flag True. Any selected row that is not a
                    ' product line removes the entry.
                    For i As Integer = 0 To ids.Length - 1
                        If Portal.GetItemBOID(ids(i)) <> Constants.Sales.Objects.ProductLine.Id Then
                            canSetTargetDeliveryDate = False
                            Exit For
                        End If
                    Next
                    If canSetTargetDeliveryDate Then
                        menuArgs.MenuBar.AddSeparator()
                        menuArgs.MenuBar.Add(Menus("SetTargetDeliveryDate"))
                    End If
                End If
            End If
        End If
        MyBase.OnControlEvent(sender, e)

        If sender.Name = "TGSalesDocumentItems" Then
            ' Line types are compared through their portal IDs, resolved from GUIDs on every drop.
            If e.Name = "DragDrop" Then
                Dim d As Long = Portal.GetItemIDbyGUID(GUID_SALES_LINE_DISCOUNT_DOCUMENT)
                Dim d1 As Long = Portal.GetItemIDbyGUID(GUID_SALES_LINE_DISCOUNT_SUBTOTAL)
                Dim p As Long = Portal.GetItemIDbyGUID(GUID_SALES_LINE_PRODUCT)
                Dim s As Long = Portal.GetItemIDbyGUID(GUID_SALES_LINE_SUBTOTAL)

                Dim gtTG As TreeGrid = CType(sender, TreeGrid)
                Try

                    Dim de As TreeGrid.DragDropEvent = CType(e, TreeGrid.DragDropEvent)
                    Dim DropParent As Long
                    DropParent = de.DropTarget_ID

                    ' Dropping onto a subtotal puts the row inside it; dropping onto any other row
                    ' makes it a sibling under that row's parent. After Outdent, dropping onto the
                    ' row's own parent subtotal moves it one level up. For example, a line inside
                    ' subtotal S at root outdented onto S ends with parent 0.
                    If de.DropTarget_BOID() <> s Then
                        DropParent = de.DropTarget_ParentID
                    ElseIf outdentFlag AndAlso de.DropTarget_ID = de.DragSource_ParentID Then
                        DropParent = de.DropTarget_ParentID
                    End If
                    ' Document discount lines are allowed only at root level (DropParent 0).
                    If de.DragSource_BOID = d Then
                        If DropParent <> 0 Then
                            MsgBox("OrderDiscountLineInAGroup", "OrderDiscountLineInAGroupTitle",
                                   MessageBoxStyle.Exclamation)
                            e.Handled = True
                        End If
                    ElseIf de.DragSource_BOID = d1 Then
                        If DropParent = 0 Then
                            MsgBox("GroupDiscountLineOutsideAGroup", "GroupDiscountLineOutsideAGroupTitle",
                                   MessageBoxStyle.Exclamation)
                            e.Handled = True
                        Else
                            Dim Children() As Long = gtTG.GetChildren(gtTG.GetRowIndex(DropParent))
                            If Not Children Is Nothing Then
                                For Each tmp As Long In Children
                                    If CType(gtTG.InnerTable.GetValue(gtTG.GetRowIndex(tmp), "SalesDocumentItem_BOID"), Long) _
                                        = d1 AndAlso tmp <> de.DragSource_ID Then
                                        MsgBox("MultipleGroupDiscountLinesInAGroup",
                                               "MultipleGroupDiscountLinesInAGroupTitle",
                                               MessageBoxStyle.Exclamation)
                                        e.Handled = True
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                        Dim TaxCodeIdFromChild As Long = CType(gtTG.InnerTable.GetValue(gtTG.InnerTable.GetRowIndex(de.DragSource_ID, gtTG.IDColumn), "SalesDocumentItem_Taxcode_ID"), Long)
                        If Not CheckDiscountVatConsistencyDownTree(gtTG, DropParent, TaxCodeIdFromChild) OrElse Not CheckDiscountVatConsistencyUpTree(gtTG, DropParent, TaxCodeIdFromChild, False, d1) Then
                            MsgBox("BadDiscountLineTaxCode", "BadDiscountLineTaxCodeTitle", MessageBoxStyle.Exclamation)
                            e.Handled = True
                        End If
                    ElseIf de.DragSource_BOID = p Then
                        Dim TaxCodeIdFromChild As Long = CType(gtTG.InnerTable.GetValue(gtTG.InnerTable.GetRowIndex(de.DragSource_ID, gtTG.IDColumn), "SalesDocumentItem_Taxcode_ID"), Long)
                        If Not CheckDiscountVatConsistencyUpTree(gtTG, DropParent, TaxCodeIdFromChild, False, d1) Then
                            MsgBox("BadDiscountLineTaxCode", "BadDiscountLineTaxCodeTitle", MessageBoxStyle.Exclamation)
                            e.Handled = True
                        End If
                    ElseIf de.DragSource_BOID = s Then
                        Dim TaxCodeIdFromChild As Long = 0
                        Dim taxCodeIdList As List(Of Long) = New List(Of Long)
                        CollectDiscountVatIdDownTree(gtTG, de.DragSource_ID, taxCodeIdList)
                        If taxCodeIdList.Count > 0 Then
                            TaxCodeIdFromChild = taxCodeIdList(0)
                        End If
                        If Not CheckDiscountVatConsistencyUpTree(gtTG, DropParent, TaxCodeIdFromChild, taxCodeIdList.Count > 1, d1) Then
                            MsgBox("BadDiscountLineTaxCode", "BadDiscountLineTaxCodeTitle", MessageBoxStyle.Exclamation)
                            e.Handled = True
                        End If
                    End If
                    ' Include-in-sum only changes when the dragged row differs from its new
                    ' parent; a drop at root counts as included.
                    If Not e.Handled Then
                        Dim ddIncludeInSum As Boolean = CType(gtTG.InnerTable.GetValue(gtTG.InnerTable.GetRowIndex(de.DragSource_ID, gtTG.IDColumn), "SalesDocumentItem_IncludeInSum"), Boolean)
                        Dim dtIncludeInSum As Boolean = True
                        If DropParent <> 0 Then
                            dtIncludeInSum = CType(gtTG.InnerTable.GetValue(gtTG.InnerTable.GetRowIndex(DropParent, gtTG.IDColumn), "SalesDocumentItem_IncludeInSum"), Boolean)
                        End If
                        If ddIncludeInSum <> dtIncludeInSum Then
                            Dim updateIncludeInSum As Boolean = True

                            ' An excluded subtotal whose old parent was included (or root) keeps
                            ' its exclusion. For example, an excluded subtotal moved from root
                            ' into an included group stays excluded.
                            If de.DragSource_BOID = s Then
                                Dim ddParentIncludeInSum As Boolean = True
                                If de.DragSource_ParentID <> 0 Then
                                    ddParentIncludeInSum = CType(gtTG.InnerTable.GetValue(gtTG.InnerTable.GetRowIndex(de.DragSource_ParentID, gtTG.IDColumn), "SalesDocumentItem_IncludeInSum"), Boolean)
                                End If
                                If ddParentIncludeInSum AndAlso Not ddIncludeInSum Then
                                    updateIncludeInSum = False
                                End If
                            End If

                            If updateIncludeInSum Then
                                Using dbs = Portal.CreateDBScript
                                    dbs.AddBeginTransaction()
                                    dbs.AddCommitAllTransactionsOnExecute()
                                    Dim sqlUpdate As String = "UPDATE terpSalesDocumentsItems SET SalesDocumentItem_IncludeInSum = "
                                    If dtIncludeInSum Then
                                        sqlUpdate = sqlUpdate & 1
                                    Else
                                        sqlUpdate = sqlUpdate & 0
                                    End If

                                    sqlUpdate &= " WHERE SalesDocumentItem_ID = " & de.DragSource_ID
                                    dbs.AddSQL(sqlUpdate)
                                    ' For a subtotal the new flag is also applied to its children
                                    ' in the same script.
                                    If de.DragSource_BOID() = s Then
                                        'darf sonst die Kinder einschliessen
                                        BusinessSuite.Sales.Documents.Items.Sum.IncludeChildrenInSum(dbs, de.DragSource_ID, dtIncludeInSum)
                                    End If
                                    dbs.Execute()
                                End Using

                            End If
                        End If
                        ' Set before the server event is posted, so the resulting item-updated
                        ' event recalculates the document amounts once.
                        handleDropDownFlag = True
                        Using dbs = Portal.CreateDBScript
                            dbs.AddBeginTransaction()
                            dbs.AddCommitAllTransactionsOnExecute()
                            PostServerEvent(dbs, ServerEventEnum.UpdateEvent, de.DragSource_ID, de.DragSource_BOID, "")
                            dbs.Execute()
                        End Using

                        GeneratePreview()
                    End If
                    de = Nothing
                Catch ex As Exception
                    MsgBox(ex.Message, "Error", MessageBoxStyle.Exclamation)
                    e.Handled = True
                End Try
                ' Outdent mode lasts for exactly one drag-drop, whether or not it succeeded.
                outdentFlag = False
            ElseIf e.Name = "MenuItem.Indent" Then
            ElseIf e.Name = "MenuItem.Outdent" Then
                outdentFlag = True
            End If
        End If

        ' For the address editors, supplies the page caption with or without the "(*)" marker and
        ' clears the comment.
        If e.Name = "QueryPageCount" Then
            Dim tec = TryCast(e.Argument("Control"), Nortavex.Controls.TextEditorControl)
            If tec IsNot Nothing AndAlso (addressContolsPropertyNames.Any(Function(c) (String.Equals(c, tec.PropertyName, StringComparison.InvariantCultureIgnoreCase)))) Then
                e.Argument("CurrentCaption") = GetPageCaption(Properties(tec.PropertyName))
                e.Argument("Comment") = ""
                e.Handled = True
            End If
        End If

        If sender.Name = "TGSalesDocumentItems" AndAlso TypeOf e Is TreeGrid.QueryNewItemMember Then
            Dim tg As TreeGrid = CType(sender, TreeGrid)
            Dim evargs As TreeGrid.QueryNewItemMember = CType(e, TreeGrid.QueryNewItemMember)
            ' Applies only when OnLayout enabled separate icons and the grid asks for the Lines
            ' group.
            If tg.ShowTBNewAsSeparateIcons AndAlso evargs.BusinessObjectInfo.GUID = Constants.Sales.Groups.Lines.Guid Then
                ' Types listed in documentLinesGuids come first in list order; unlisted types
                ' compare equal. For example, comparing a page break with a text line returns 1 at
                ' the TextLine entry, so the text line sorts first. List.Sort is not stable, so
                ' unlisted types can change their relative order.
                documentLinesBOs.Sort(Comparer(Of BusinessObjectInfo).Create(Function(x, y)
                                                                                 For Each c In documentLinesGuids
                                                                                     If x.GUID.Equals(c) Then Return If(y.GUID.Equals(c), 0, -1)
                                                                                     If y.GUID.Equals(c) Then Return 1
                                                                                 Next
                                                                                 Return 0
                                                                             End Function))
                Dim mi(documentLinesBOs.Count - 1) As MenuItem
                For i = 0 To documentLinesBOs.Count - 1
                    ' Each entry is the menu OnCreate added for that type; a line type without
                    ' such a menu would fail here.
                    mi(i) = Menus(CreateMenuItemPrefix & documentLinesBOs(i).GUID)
                Next
                evargs.NewItemMembers = mi
                e.Handled = True
                evargs.ItemsSorted = True
            End If
        End If
    End Sub

    Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
        MyBase.OnPropertyChanged(sender, OldValue)
        ' Keeps the "(*)" page marker in step when an address property changes, but only while the
        ' form is hosted.
        If addressContolsPropertyNames.Any(Function(c) c = sender.Name) AndAlso Host IsNot Nothing Then
            SetIndicateOnPageCaption(sender)
        End If
    End Sub

    ''' <summary>
    ''' Walks from parentNodeId up to the root. At each level, every group discount among the
    ''' children must have taxCodeId, and with multipleTaxIds any group discount fails. A zero
    ''' parent or zero tax code passes at once. For example, a product with tax code 5 dropped under
    ''' a group whose discount has code 7 returns False.
    ''' </summary>
    Private Function CheckDiscountVatConsistencyUpTree(tg As TreeGrid, parentNodeId As Long, taxCodeId As Long, multipleTaxIds As Boolean, groupDiscountBoid As Long) As Boolean
        If parentNodeId <> 0 AndAlso taxCodeId <> 0 Then
            Dim children() As Long = tg.GetChildren(tg.GetRowIndex(parentNodeId))

            If children IsNot Nothing Then
                For Each c As Long In children

                    If CType(tg.InnerTable.GetValue(tg.InnerTable.GetRowIndex(c, tg.IDColumn), "SalesDocumentItem_BOID"), Long) = groupDiscountBoid Then
                        If multipleTaxIds Then
                            Return False
                        End If
                        If CType(tg.InnerTable.GetValue(tg.InnerTable.GetRowIndex(c, tg.IDColumn), "SalesDocumentItem_Taxcode_ID"), Long) <> taxCodeId Then
                            Return False
                        End If
                    End If
                Next
            End If

            ' Moves one level up; the recursion stops when the parent ID read from the row is 0.
            parentNodeId = tg.InnerTable.GetValue(tg.InnerTable.GetRowIndex(parentNodeId, tg.IDColumn), "SalesDocumentItem_Parent_SalesDocumentItem_ID")
            If parentNodeId <> 0 Then
                Return CheckDiscountVatConsistencyUpTree(tg, parentNodeId, taxCodeId, multipleTaxIds, groupDiscountBoid)
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Checks depth-first that every descendant with a nonzero tax code uses taxCodeId. Rows with
    ''' code 0 are ignored, and a zero taxCodeId passes at once.
    ''' </summary>
    Private Function CheckDiscountVatConsistencyDownTree(tg As TreeGrid, parentNodeId As Long, taxCodeId As Long) As Boolean
        If Not taxCodeId = 0 Then
            Dim children() As Long = tg.GetChildren(tg.GetRowIndex(parentNodeId))

            If children IsNot Nothing Then
                For Each c As Long In children
                    Dim taxCodeIdFromChild As Long = CType(tg.InnerTable.GetValue(tg.InnerTable.GetRowIndex(c, tg.IDColumn), "SalesDocumentItem_Taxcode_ID"), Long)
                    If taxCodeIdFromChild <> 0 AndAlso taxCodeIdFromChild <> taxCodeId Then
                        Return False
                    End If
                    If Not CheckDiscountVatConsistencyDownTree(tg, c, taxCodeId) Then
                        Return False
                    End If
                Next
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Adds each distinct nonzero tax code below parentNodeId in pre-order, so index 0 holds the
    ''' first code met in the tree.
    ''' </summary>
    Private Sub CollectDiscountVatIdDownTree(tg As TreeGrid, parentNodeId As Long, taxCodeIds As List(Of Long))
        Dim children() As Long = tg.GetChildren(tg.GetRowIndex(parentNodeId))
        If Not children Is Nothing Then
            For Each c As Long In children
                Dim taxCodeIdFromChild As Long = CType(tg.InnerTable.GetValue(tg.InnerTable.GetRowIndex(c, tg.IDColumn), "SalesDocumentItem_Taxcode_ID"), Long)
                If Not taxCodeIdFromChild = 0 AndAlso Not taxCodeIds.Contains(taxCodeIdFromChild) Then
                    taxCodeIds.Add(taxCodeIdFromChild)
                End If
                CollectDiscountVatIdDownTree(tg, c, taxCodeIds)
            Next
        End If
    End Sub

    ''' <summary>
    ''' The drop flag is cleared by the first update event after a drop, whatever the object type.
    ''' The amounts are recalculated only when that event concerns a group discount, product or
    ''' subtotal line.
    ''' </summary>
    Protected Overrides Sub OnServerEventItemUpdated(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo)
        MyBase.OnServerEventItemUpdated(ItemID, boi)
        If handleDropDownFlag Then
            handleDropDownFlag = False
            If boi.GUID = GUID_SALES_LINE_DISCOUNT_SUBTOTAL OrElse boi.GUID = GUID_SALES_LINE_PRODUCT OrElse boi.GUID = GUID_SALES_LINE_SUBTOTAL Then
                Using dbs = Portal.CreateDBScript()
                    dbs.AddBeginTransaction()
                    dbs.AddCommitAllTransactionsOnExecute()
                    RefreshAmounts(dbs, "Sales", ID.ToString)
                    dbs.Execute()
                End Using
            End If
        End If
        ' When the document itself changed, the margin figures are stale and are cleared until
        ' CalculateAmountCovered runs again; the caption and the preview are refreshed.
        If ItemID = ID AndAlso Me.Visible Then
            Properties("Runtime_CoveredAmount").ManagedValue = Nothing
            Properties("Runtime_CoveredAmountCC").ManagedValue = Nothing
            Properties("Runtime_EffectiveCoveredAmount").ManagedValue = Nothing
            Properties("Runtime_EffectiveCoveredAmountCC").ManagedValue = Nothing

            Host.CurrentCaption = GetCurrentCaption()
            GeneratePreview()
        End If
    End Sub

    Protected Overrides Sub OnFillToolBar()
        MyBase.OnFillToolBar()
        ' The preview toggle is placed at position 0 of the toolbar.
        If Menus.KeyExists("PreviewVisibleControl") Then Host.ToolBar.AddAtPosition(Menus("PreviewVisibleControl"), 0)
    End Sub

    ''' <summary>
    ''' A deleted item may have been one of the lines, so the visible preview is regenerated.
    ''' </summary>
    Protected Overrides Sub OnServerItemEventDeleted(ByVal e As ItemEventArgs)
        MyBase.OnServerItemEventDeleted(e)
        If Me.Visible Then
            GeneratePreview()
        End If
    End Sub

    Protected Overrides Sub OnServerEventItemCreated(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo)
        MyBase.OnServerEventItemCreated(ItemID, boi)
        If ItemID = ID AndAlso Me.Visible Then
            Host.CurrentCaption = GetCurrentCaption()
            GeneratePreview()
        End If
    End Sub

    ''' <summary>
    ''' Adds up to 10 selected documents to a route plan chosen by the user. All of them must share
    ''' one company site (the DISTINCT query returns one row). The itinerary check runs before
    ''' browsing, and the list offers only plans with no items from another site. Adding runs as a
    ''' background task only when a plan was picked (nonzero ID).
    ''' </summary>
    <CallableAction(CallableActionMode.SharedAction)>
    Public Shared Sub AddToRoutePlan(aci As ActionCallerInfo)
        If aci.RelatedItemIDRange.Length > 0 Then
            If aci.RelatedItemIDRange.Length > 10 Then
                Throw New Nortavex.LocalizableException("GoogleMapWaypointsLimitExceeded",
                                               "The maximum number of documents for map route exceeded. The number is limited to 10.")
            End If
            Dim route As Table =
                    Portal.CurrentInstance.GetTableNoCacheUpdate(
                        "SELECT DISTINCT SalesDocument_CompanySite_ID FROM terpSalesDocuments WHERE SalesDocument_ID IN (" & String.Join(", ", aci.RelatedItemIDRange) & ")")
            If route.RowCount > 1 Then
                Throw New Nortavex.LocalizableException("DeliveryNoteCompanySiteNotSame", "It is not possible to to draw map for sales documents from different company sites selected")
            End If
            Dim companySiteId As Long = route.GetValueAsInt64(0, "SalesDocument_CompanySite_ID")
            Nortavex.ContainerFactory.GetItem(Of Nortavex.Business.Erp.RoutePlans.IRoutePlanValidationService)().AssertUniqueItineraryConstraint(
                aci.GetCallingBusinessItem().Portal, aci.RelatedItemIDRange, Enumerable.Empty(Of Long)())
            Dim routeFilter As String = "NOT EXISTS ( SELECT 1 FROM terpRoutesPlansItems  INNER JOIN terpSalesDocuments ON RoutePlanItem_SalesDocument_ID = SalesDocument_ID  WHERE RoutePlanItem_RoutePlan_ID = RoutePlan_ID AND SalesDocument_CompanySite_ID <> " & companySiteId & ")"

            Dim routeid As Long =
                    Portal.CurrentInstance.Application.StartItem.Browse(Constants.Sales.Objects.RoutePlan.Guid, 0, routeFilter, "", Nothing)
            If routeid Then
                aci.GetCallingBusinessItem().ExecuteAsInteractiveAsync(Async Function(i As IInteractive)
                                                                           Await Task.Run(Sub() AddToRoutePlan(aci, routeid))
                                                                       End Function)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Appends the documents to the plan with increasing node orders after the current maximum. The
    ''' limit covers existing and new items together, so 7 existing plus 4 new gives 11 and throws.
    ''' </summary>
    Private Shared Sub AddToRoutePlan(ByVal aci As ActionCallerInfo, ByVal routePlanId As Long)
        Dim itemsCount$ = "SELECT MAX(RoutePlanItem_NodeOrder) AS NodeOrder, Count(1) AS [Count] " &
                           " FROM terpRoutesPlansItems " &
                           " WHERE RoutePlanItem_RoutePlan_ID = " & routePlanId
        ' An aggregate query without GROUP BY returns one row even for an empty plan, and its
        ' Count is then 0.
        Dim t As Table = Portal.CurrentInstance.GetTable(itemsCount)
        Dim c As Integer = Nothing
        Dim nodeOrder = 0D
        If t.RowCount > 0 Then
            c = t.GetValueAsInt32(0, "Count")
            nodeOrder = t.GetValueAsDecimal(0, "NodeOrder")
        End If
        If aci.RelatedItemIDRange.Length + c > 10 Then
            Throw New Nortavex.LocalizableException("GoogleMapWaypointsLimitExceeded",
                                           "The maximum number of documents for map route exceeded. The number is limited to 10.")
        End If
        nodeOrder += 1
        Dim routeItem As BusinessItem = Nothing
        Dim lineItem As BusinessItem = Nothing

        ' All new plan items are saved to one transactional script, so they are either all written
        ' or none are. The plan item and the last line item are closed in Finally.
        Try
            routeItem = Portal.CurrentInstance.OpenItem(routePlanId, Constants.Sales.Objects.RoutePlan.Id)
            Using dbs = Portal.CurrentInstance.CreateDBScript
                dbs.AddBeginTransaction()
                dbs.AddCommitAllTransactionsOnExecute()
                For Each i As Long In aci.RelatedItemIDRange
                    lineItem = routeItem.CreateItem(Constants.Sales.Objects.RoutePlanItem.Guid)
                    lineItem.Properties("RoutePlanItem_NodeOrder").Value = nodeOrder
                    lineItem.Properties("RoutePlanItem_SalesDocument_ID").Value = i
                    lineItem.SaveAndCloseToDBScript(dbs)
                    nodeOrder += 1
                Next
                dbs.Execute
            End Using
        Finally
            If routeItem IsNot Nothing AndAlso Not routeItem.IsClosed Then
                routeItem.Close()
            End If
            If lineItem IsNot Nothing AndAlso Not lineItem.IsClosed Then
                lineItem.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Opens the activity wizard for the selected documents in the sales and debtor documents
    ''' group; with an empty selection nothing opens.
    ''' </summary>
    <CallableAction(CallableActionMode.SharedAction)>
    Public Shared Sub GenerateActivities(ByVal aci As ActionCallerInfo)
        If aci.RelatedItemIDRange.Length = 0 Then
            Return
        End If
        Dim gaw As Activities.GenerateActivityWizard = CType(Portal.CurrentInstance.CreateItem(Constants.Activities.Objects.GenerateActivitiesWizard.Guid), Activities.GenerateActivityWizard)
        gaw.RelatedGroupId = Constants.Sales.Groups.SalesAndDebtorDocuments.Id
        gaw.SourceDocumentIds = aci.RelatedItemIDRange
        gaw.Show()
    End Sub

    ''' <summary>
    ''' True when the current edit status is the deleted status.
    ''' </summary>
    Public Overrides Function IsDeletedToRecycleBin() As Boolean
        Return Properties("SalesDocument_Edit_Status_Dimension_ID").ValueAsInt64 = Constants.Sales.Dimensions.EditStatusDeleted.Id
    End Function

    ''' <summary>
    ''' Uses the original value, so it reflects the state loaded before any unsaved change.
    ''' </summary>
    Public Overrides Function WasDeletedToRecycleBin() As Boolean
        Return CLng(Properties("SalesDocument_Edit_Status_Dimension_ID").OriginalValue) = Constants.Sales.Dimensions.EditStatusDeleted.Id
    End Function

    ''' <summary>
    ''' Sets the controlling person on the document and on all its product lines. The browse starts
    ''' from the current value, or from the account's sales person when none is set. Cancel ends
    ''' without changes, and clearing a mandatory value throws. Pending edits are saved and the form
    ''' unlocked before a second instance of the document is opened and written. UpdateProperties
    ''' then reloads this form.
    ''' </summary>
    <CallableAction(CallableActionMode.None)>
    Public Sub SetControllingPersonnel()
        Dim personnelId As Long = Properties("SalesDocument_Controlling_Personnel_ID").ValueAsInt64
        If personnelId = 0 AndAlso AccountId AndAlso AccountTable IsNot Nothing Then
            personnelId = AccountTable.GetValueAsInt64(0, "Account_Sales_Personnel_ID")
        End If
        Dim selectionResult As MessageBoxButton = MessageBoxButton.Cancel
        personnelId = Browse(Constants.Organization.Groups.Employees.Guid, personnelId, "", "", selectionResult)
        If selectionResult = MessageBoxButton.Cancel Then Return

        If personnelId = 0 AndAlso Constants.Sales.Registry.SetDefaultSalesControllingPerson.Value AndAlso
            IsRelatedToSalesControlling() Then
            Throw New BW2DataMissingException(Properties("SalesDocument_Controlling_Personnel_ID"))
        End If

        If NeedsSave() Then
            Save()
        End If
        Unlock()

        Dim lineIdsScript As String = "SELECT SalesDocumentItem_ID " & vbNewLine &
            "FROM terpSalesDocumentsItems " & vbNewLine &
            "WHERE SalesDocumentItem_BOID = " & Constants.Sales.Objects.ProductLine.Id & " " & vbNewLine &
            "AND SalesDocumentItem_SalesDocument_ID = " & ID
        Dim lineIDs As IEnumerable(Of Long) = DataTableProviderHelper.GetTableRows(GetTable(lineIdsScript)).Select(Function(r) CType(r("SalesDocumentItem_ID"), Long))

        Dim documentItem As BusinessItem = Nothing
        Try
            documentItem = Portal.OpenItem(ID)
            ' The header and each product line are saved to one transactional script, so the
            ' person changes everywhere or nowhere.
            Using dbs = Portal.CreateTransactionalDBScript()
                documentItem.Properties("SalesDocument_Controlling_Personnel_ID").ManagedValue = personnelId
                documentItem.SaveToDBScript(dbs)
                For Each lineId In lineIDs
                    Dim lineItem As BusinessItem = Nothing
                    Try
                        lineItem = documentItem.OpenItem(lineId)
                        lineItem.Properties("SalesDocumentItem_Personnel_ID").ManagedValue = personnelId
                        lineItem.SaveAndCloseToDBScript(dbs)
                    Finally
                        BusinessItem.CloseItemIfOpen(lineItem)
                    End Try
                Next
                documentItem.CloseToDBScript(dbs)
                dbs.Execute()
            End Using
        Finally
            BusinessItem.CloseItemIfOpen(documentItem)
        End Try
        UpdateProperties()
    End Sub

    ''' <summary>
    ''' Postal delivery hook; by default it prints the default report.
    ''' </summary>
    Protected Overridable Sub PrintDeliverableDocument()
        PrintDefaultReport()
    End Sub

    ''' <summary>
    ''' Takes the delivery type from the document, or else from document settings loaded for the
    ''' type, account, company and site; if it is still 0, a localized error names the document
    ''' number. Postal delivery prints; web-link and other types create an email with a link or an
    ''' attachment. The registry decides whether the email opens for editing or is saved as a draft.
    ''' </summary>
    Public Async Function DeliverDocument() As Task
        Dim documentDeliveryTypeId As Long = DeliveryTypeId
        If documentDeliveryTypeId = 0 Then
            Dim settings As Nortavex.Business.SalesPurchase.DocumentSettings =
                Await New Nortavex.Business.SalesPurchase.DocumentSettingsLoader(Portal).LoadAsync(UniqueId.Boid, AccountId, CompanyId,
                                                                                                     CompanySiteId)
            documentDeliveryTypeId = settings.DeliveryTypeId
        End If
        If documentDeliveryTypeId = 0 Then
            Dim emptyTypeException As New Nortavex.LocalizableException("EmptyInvoiceDeliveryType",
                                           "Empty delivery type for document [{documentName}]. It should be determined on document or in account or at company.")
            emptyTypeException.LocalizableMessage.SetInt32("documentName", SalesDocumentNumber)
            Throw emptyTypeException
        End If
        If documentDeliveryTypeId = Constants.Sales.Dimensions.InvoiceDeliveryTypeEbill.Id Then
            Throw New NotImplementedException("EBilling is not supported")
        Else
            ts.Verbose0($"Delivering document {SalesDocumentNumber} by method {Portal.Cache.GetItemTextMedium(documentDeliveryTypeId)}")

            If documentDeliveryTypeId = Constants.Sales.Dimensions.InvoiceDeliveryTypePostal.Id Then
                PrintDeliverableDocument()
            Else
                Await Nortavex.Business.Common.ItemEmails.BusinessItemEmailServiceSelector.TryGetService(
                    UniqueId,
                    If(Constants.Common.Registry.ImmediatelySendItemEmails.Value,
                   Nortavex.Business.Common.ItemEmails.BusinessItemEmailCreateMode.OpenForEdit,
                   Nortavex.Business.Common.ItemEmails.BusinessItemEmailCreateMode.SaveAsDraft)).CreateEmailAccordingToMode _
                    (New Nortavex.Business.Common.ItemEmails.BusinessItemEmailCommand With
                    {
                    .EmailType =
                    If(documentDeliveryTypeId = Constants.Sales.Dimensions.InvoiceDeliveryTypeWeblink.Id,
                    Nortavex.Business.Common.ItemEmails.BusinessItemEmailType.WebLink,
                Nortavex.Business.Common.ItemEmails.BusinessItemEmailType.Attachment),
                    .UniqueId = UniqueId
                    })
            End If

        End If
        ' Reached only when delivery threw no exception; the delivered flag is set and saved.
        SetStatusDelivered()
        Save()
    End Function


    ''' <summary>
    ''' Call the DeliverDocument() of the common DocumentBase for each selected document
    ''' </summary>
    <CallableAction(CallableActionMode.SharedAction)>
    Public Shared Async Sub Deliver(ByVal aci As ActionCallerInfo)
        ' Delivers the selected documents. A single selection that is the calling document is
        ' delivered in the foreground; anything else runs as a background process.
        If aci.RelatedItemIDRange?.Length = 0 Then Return
        Dim item As BusinessItem = aci.GetCallingBusinessItem()

        If aci.RelatedItemIDRange.Length = 1 AndAlso TypeOf item Is DocumentBase Then
            Await DirectCast(item, DocumentBase).DeliverDocument()
            Return
        End If

        Dim bg As New BackgroundProcessSettings With {.Title = "Deliver", .IsAutoDispose = True, .KeepOpenOptions = BackgroundProcessKeepOpenOptions.KeepOpenCompleted}
        Await item.ExecuteAsBackgroundProcessAsync(bg,
            Async Function(backgroundProcess As IBackgroundProcess)
                backgroundProcess.OnProgressChanged(New Nortavex.ProgressEventArgs(0, aci.RelatedItemIDRange.Length, String.Empty))
                Dim countProcessed As Integer = 0
                Dim successCount As Integer = 0
                Dim failedCount As Integer = 0
                ts.Information0($"Processing delivery of {aci.RelatedItemIDRange.Length} documents")
                ' Each document is opened and delivered separately. A failure is logged and
                ' counted without stopping the batch, while cancellation throws and ends it. Each
                ' document is closed in Finally.
                For Each documentUniqueId As ItemUniqueId In aci.RelatedItemUniqueIdRange
                    If backgroundProcess.CancellationToken.IsCancellationRequested Then
                        Throw New BW2CancelledByUserException("Cancelled")
                    End If
                    Dim document As DocumentBase = item.Portal.OpenTypedItem(Of DocumentBase)(documentUniqueId)

                    Try
                        backgroundProcess.SetInfoLine1(document.SalesDocumentNumber.ToString)
                        Try
                            Await document.DeliverDocument()
                            successCount += 1
                        Catch ex As Exception
                            ts.Error1(ex, $"Delivering document {document.SalesDocumentNumber} failed")
                            failedCount += 1
                        End Try
                    Finally
                        BusinessItem.CloseItemIfOpen(document)
                    End Try

                    countProcessed += 1

                    backgroundProcess.OnProgressChanged(New Nortavex.ProgressEventArgs(countProcessed, aci.RelatedItemIDRange.Length, String.Empty))
                Next
                backgroundProcess.OnProgressChanged(New Nortavex.ProgressEventArgs(aci.RelatedItemIDRange.Length,
                                                                          aci.RelatedItemIDRange.Length,
                                                                          item.Portal.Application.StartItem.GetCaptionByKey(
                                                                              "Finished")))

                ' The summary shows the sent and failed counts, for example "3 sent, 1 failed"
                ' after four documents.
                Dim message As Nortavex.LocalizableMessage = New Nortavex.LocalizableMessage("DeliveryCompletedMessage",
                                                                           "Delivery completed:  [{cSuccess}] sent, [{cFailed}] failed.")
                message.SetInt32("cSuccess", successCount)
                message.SetInt32("cFailed", failedCount)
                backgroundProcess.SetInfoLine1(LocalizableMessageTranslator.Translate(message))
                ts.Information0(message.ToString())
            End Function, False)
    End Sub

    ''' <summary>
    ''' Clears the delivered flag that DeliverDocument sets.
    ''' </summary>
    <CallableAction(CallableActionMode.None)>
    Public Sub SetStatusNotDelivered()
        SetDocumentDelivered(False)
    End Sub

    Public Sub SetStatusDelivered()
        SetDocumentDelivered(True)
    End Sub

    ''' <summary>
    ''' Stores the flag in the document's delivered property.
    ''' </summary>
    Protected Overrides Sub SetDocumentDelivered(ByVal value As Boolean)
        Properties("SalesDocument_InvoiceDelivered").ManagedValue = value
    End Sub

    ''' <summary>
    ''' An unsaved document shows only the object caption. Otherwise number, account, subject and
    ''' edit status are joined with " - ", and empty parts are left out; an empty subject gives
    ''' "Caption: No - Account - Status".
    ''' </summary>
    Public Overrides Function GetCurrentCaption() As String
        If ID = 0 Then
            Return BusinessObject.CurrentCaption
        Else
            Dim captions As New List(Of String) From {
                Portal.Cache.GetItemTextMedium(Me),
                Portal.Cache.GetItemTextMedium(Properties("SalesDocument_Account_ID").ValueAsInt64),
                Properties("SalesDocument_Subject").ValueAsString,
                Portal.Cache.GetItemTextMedium(Properties("SalesDocument_Edit_Status_Dimension_ID").ValueAsInt64)}
            Return BusinessObject.CurrentCaption & ": " & String.Join(" - ", captions.Where(Function(x) Not String.IsNullOrEmpty(x)))
        End If
    End Function

    ''' <summary>
    ''' The link text is the object caption followed by the document's medium text.
    ''' </summary>
    Public Overrides Function CreateBusinessItemLink() As BusinessItemLink
        Return New BusinessItemLink(UniqueId,
                                    BusinessObject.CurrentCaption & ": " & Portal.Cache.GetItemTextMedium(Me))
    End Function

    ''' <summary>
    ''' Returns all items of the group "Lines"
    ''' </summary>
    Private Function GetLinesBOInfos() As List(Of BusinessObjectInfo)
        ' Follows the member order of the Lines group, split at commas. Each GUID must exist in
        ' the configuration, or the lookup fails.
        Dim lines As List(Of BusinessObjectInfo) = New List(Of BusinessObjectInfo)
        Dim boGuids As String()
        boGuids = Split(Portal.ConfigurationInfo.BusinessObjectGroupInfos(Constants.Sales.Groups.Lines.Guid).MembersGUID,
                        ",")

        For Each gui As String In boGuids
            lines.Add(Portal.ConfigurationInfo.BusinessObjectInfos(gui))
        Next
        Return lines
    End Function
    ''' <summary>
    ''' The document is saved first so the new line can be given its ID; if Save returns False, no
    ''' line is created. Data exceptions go to the form's handler, and other errors are only logged.
    ''' </summary>
    Private Sub CreateDocumentLine(ByVal guid As String)
        Try
            If Me.Save Then
                Dim item As BusinessItem = CreateItem(guid)
                item.Properties("SalesDocumentItem_SalesDocument_ID").Value = ID
                item.Show()
            End If
        Catch dataEx As BW2DataException
            OnDataException(dataEx)
        Catch ex As Exception
            Portal.Trace.Log($"An error occurred while creating document line guid: {guid} ex: {ex.Message}")
        End Try
    End Sub
    ''' <summary>
    ''' Applies the page markers for all address properties once the layout is complete.
    ''' </summary>
    Private Sub ConfigureAddressPageCaption()
        For Each propertyName In addressContolsPropertyNames
            SetIndicateOnPageCaption(Properties(propertyName))
        Next
    End Sub

    ''' <summary>
    ''' Properties without a control are skipped, and the container is redrawn only when the caption
    ''' actually changes.
    ''' </summary>
    Private Sub SetIndicateOnPageCaption(prop As BusinessProperty)
        Dim control As Forms.Control = prop.FindControl()
        If control Is Nothing Then
            Return
        End If
        Dim controlCaption As String = GetPageCaption(prop)

        If Not String.Equals(controlCaption, control.Page.CurrentCaption) Then
            control.Page.CurrentCaption = controlCaption
            control.Container.Redraw()
        End If
    End Sub

    ''' <summary>
    ''' Adds " (*)" when the property has a value and removes it, trimmed, when the value is empty.
    ''' For example, "Delivery" with a value becomes "Delivery (*)", and clearing it brings back
    ''' "Delivery". The property must have a control; this method does not check for one.
    ''' </summary>
    Private Function GetPageCaption(prop As BusinessProperty) As String
        Dim control As Forms.Control = prop.FindControl()

        Dim asteriskIndex As Integer = control.Page.CurrentCaption.IndexOf("(*)")
        If Not String.IsNullOrEmpty(prop.ValueAsString) Then
            If asteriskIndex <> -1 Then
                Return control.Page.CurrentCaption
            Else
                Return control.Page.CurrentCaption & " (*)"
            End If
        Else
            If asteriskIndex <> -1 Then
                Return control.Page.CurrentCaption.Substring(0, asteriskIndex).TrimEnd()
            Else
                Return control.Page.CurrentCaption
            End If
        End If
    End Function
End Class
End Namespace
