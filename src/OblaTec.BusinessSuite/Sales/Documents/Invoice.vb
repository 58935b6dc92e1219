' Adds invoice-specific behaviour to a debtor sales document: wizards that pull services,
' service-order lines and creditor items into the invoice, printing of the invoice together with
' its payment-part report, and delivery or unpacking through point-of-sale packing. Wizards get
' their context through runtime properties copied from the invoice's own properties, and
' FillDropTargetProperty sets where their new lines land in the item tree. Status changes pass
' through SetInvoiceStatusSentToDebtor and SetInvoiceStatusChanged, which first check item and
' warehouse data with SQL and only then call the base status methods. The extra toolbar menus are
' registered in OnCreate, placed once in OnLayout, enabled in OnSyncUIState and handled in
' OnMenuItemClick.
Option Explicit On 

Imports OblaTec.BusinessSuite.Shared
Imports OblaTec.BusinessSuite.Financials.Debtors
Imports OblaTec.BusinessSuite.SalesPurchaseBase
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents
Imports OblaTec.BW2Global
Imports OblaTec.BusinessSuite.Warehouse
Imports Nortavex
Imports Nortavex.Business
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools
Imports System.Text
Imports Nortavex.DocumentServer
Imports System.Threading.Tasks
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Infos

Namespace Sales.Documents

  Public Class Invoice
    Inherits DebtorDocumentBase


    ''' <summary>
    ''' Toolbar cell that holds the three extra menus; -1 means the cell has not been created yet,
    ''' so OnLayout adds it only once.
    ''' </summary>
    Private m_ServicesToInvoiceCell As Integer = -1

    ' The runtime properties of the add-lines dialog that DocumentBase.AddDocumentItems fills the same way.
    Private Const DropTarget_BusinessProperty As String = "Runtime_DropTarget_ID"
    Private Const DropTarget_NodeOrder_Property As String = "Runtime_DropTarget_NodeOrder"
    Private Const DropTarget_NodeOrderStep_Property As String = "Runtime_DropTarget_NodeOrderStep"

    ''' <summary>
    ''' Tells an add-lines wizard where its new lines go. On a visible form it uses the tree grid
    ''' selection; with nothing selected (ID 0) it sets no properties. On a hidden form it appends
    ''' after the last top-level line: a top-level maximum node order of 500 gives 600, with a step
    ''' of 1.
    ''' </summary>
    Private Sub FillDropTargetProperty(ByVal bi As BusinessItem)
      If Visible Then
        Dim tg As TreeGrid = CType(Host.Control("TGSalesDocumentItems"), TreeGrid)
        Dim selectedItemID As Int64 = tg.SelectedItemID
        Dim selectedItemBOID As Int64 = tg.SelectedItemBOID
        If selectedItemID <> 0 Then
          ' A selected subtotal line becomes the parent. The node order is the smallest top-level
          ' node order minus 100, so a minimum of 300 gives 200.
          If selectedItemBOID = Portal.GetItemIDByGUID(Constants.Sales.Objects.SubtotalLine.Guid) Then
            bi.Properties(DropTarget_BusinessProperty).Value = selectedItemID
            bi.Properties(DropTarget_NodeOrder_Property).Value = CDec(GetSQLValue("SELECT MIN(" & Constants.Sales.Properties.ItemNodeOrder.Name & ") FROM terpSalesDocumentsItems WHERE " & Constants.Sales.Properties.ItemDocumentId.Name & "=" & CStr(ID) & " AND " & Constants.Sales.Properties.ItemParentItemId.Name & " IS NULL")) - 100
          Else
            ' Any other selected line passes on its own parent and its node order, so the new
            ' lines join the same group at the position of the selection.
            selectedItemID = tg.InnerTable.GetValue(Constants.Sales.Properties.ItemParentItemId.Name)
            bi.Properties(DropTarget_BusinessProperty).Value = selectedItemID
            bi.Properties(DropTarget_NodeOrder_Property).Value = tg.InnerTable.GetValue(Constants.Sales.Properties.ItemNodeOrder.Name)
          End If
        End If
      Else
        bi.Properties(DropTarget_NodeOrder_Property).Value = CDec(GetSQLValue("SELECT MAX(" & Constants.Sales.Properties.ItemNodeOrder.Name & ") FROM terpSalesDocumentsItems WHERE " & Constants.Sales.Properties.ItemDocumentId.Name & "=" & CStr(ID) & " AND " & Constants.Sales.Properties.ItemParentItemId.Name & " IS NULL")) + 100
        bi.Properties(DropTarget_NodeOrderStep_Property).Value = 1
      End If
    End Sub

    <CallableAction()> _
    Public Sub CopyInvoice()
      ' Uses the base copy routine with a fixed target object key and no further options.
      CopyDocument("7265cc81-e817-4790-a3eb-3a7a048498ce", 0, 0, False)
    End Sub

    <CallableAction()>
    Public Sub ServiceToInvoice()
      ' The services wizard takes the invoice's account, project, currency and rate as its
      ' starting context.
      Dim m As BusinessItem = CreateItem(Constants.Sales.Objects.SelectServices.Guid, False)

      m.Properties("Runtime_Account_ID").Value = CLng(Properties("SalesDocument_Account_ID").Value)
      m.Properties("Runtime_Project_ID").Value = CLng(Properties("SalesDocument_Project_ID").Value)
      m.Properties("Runtime_Currency_ID").Value = CLng(Properties("SalesDocument_Currency_ID").Value)
      With m.Properties("Runtime_Project_ID")
        .BrowseGUID = Properties("SalesDocument_Project_ID").BrowseGUID
        ' Limits the project browse to projects in the invoice's currency, so the services picked
        ' match the document currency.
        .UserValidationRuleSQL = "Project_Currency_ID=" & CLng(Properties("SalesDocument_Currency_ID").Value)
      End With
      m.Properties("Runtime_Rate").Value = CDec(Properties("SalesDocument_CurrencyRate").Value)
      FillDropTargetProperty(m)
      m.ShowDialog()
    End Sub

    <CallableAction()>
    Public Sub ServiceOrderToInvoice()
      ' The wizard is built from the current property values, and the invoice is then saved before
      ' the dialog opens.
      Dim m As BusinessItem = CreateServiceOrderToInvoiceWizard()
      Save()
      m.ShowDialog()
    End Sub

    ''' <summary>
    ''' Builds the service-order wizard without showing it. Its case browse always hides closed
    ''' cases. When the invoice has an account it also shows only that account's cases; with account
    ''' 0 only the status filter applies.
    ''' </summary>
    Public Function CreateServiceOrderToInvoiceWizard() As BusinessItem
      Dim m As BusinessItem = CreateItem(Constants.Sales.Objects.SelectServiceOrderItems.Guid, False)

      m.Properties("Runtime_Account_ID").Value = CLng(Properties("SalesDocument_Account_ID").Value)
      m.Properties("Runtime_Currency_ID").Value = CLng(Properties("SalesDocument_Currency_ID").Value)

      Dim Filter As String = "Case_Status_Dimension_ID<>" & Constants.CustomerServices.Dimensions.SupportRequestStatusClosed.Id
      If CLng(Properties("SalesDocument_Account_ID").Value) <> 0 Then
        Filter &= " AND Case_Account_ID=" & CLng(Properties("SalesDocument_Account_ID").Value)
      End If
      With m.Properties("Runtime_Case_ID")
        .BrowseGUID = Constants.CustomerServices.Objects.SupportRequest.Guid
        .UserValidationRuleSQL = Filter
      End With
      m.Properties("Runtime_Rate").Value = CDec(Properties("SalesDocument_CurrencyRate").Value)
      FillDropTargetProperty(m)
      Return m
    End Function

    <CallableAction()> _
    Public Sub CreditorsToInvoice()
      ' Opens the creditors wizard with no context copied from the invoice.
      Dim m As BusinessItem = CreateItem("f2eaeadc-7774-4d09-b2ef-c5001445dba6", False)
      m.ShowDialog()
    End Sub

    <CallableAction()> _
    Public Sub ProcessToCreditNote()
      ' The credit-note process wizard receives this invoice's ID, object GUID, subject and number
      ' as its source, plus a fixed target object GUID. It opens with Show rather than as a modal
      ' dialog.
      Dim m As BusinessItem = CreateItem("b9ef4aad-edae-4acb-b1d2-fb769a708f2b", False)
      m.Properties("Runtime_Source_Item_ID").Value = ID
      m.Properties("Runtime_Source_BusinessObject_Guid").Value = BusinessObject.GUID
      m.Properties("Runtime_Target_BusinessObject_Guid").Value = "f7bb890d-c2eb-4867-8e9f-09c36a11419e"
      m.Properties("Runtime_Source_Subject").Value = Properties(Prefix & "Document_Subject").Value
      m.Properties("Runtime_Source_Number").Value = Properties(Prefix & "Document_Number").Value
      m.Show()
    End Sub

    <CallableAction()> _
    Public Sub PrintESR()
      ' Prints only the payment part. A report ID of 0 means no payment part applies and nothing
      ' is printed.
      Dim reportID As Int64 = GetPaymentPartReportId()
      If reportID <> 0 Then
        Using RE As New Reports.ReportEngine(Me, reportID, False, False)
          RE.PrintReport(False, "", 1)
        End Using
      End If
    End Sub

    <CallableAction()> _
    Public Sub PrintInvoiceESR()
      Dim reportID As Int64 = GetDefaultReportID()
      Dim ESRreportID As Int64 = GetPaymentPartReportId()
      ' Collects the report IDs that the invoice report appended to itself, so a payment part
      ' printed that way is not printed a second time.
      Dim savedReportIds As New List(Of Int64)
      If reportID <> 0 Then
        Using RE As New Reports.ReportEngine(Me, reportID, False, False)
          RE.PrintReport(False, "", 1)
          savedReportIds.AddRange(RE.ActiveReportReportBinder.AppendReportIds)
        End Using
      End If

      ' Prints the payment part separately only when one applies and the invoice print did not
      ' already include it.
      If ESRreportID <> 0 And Not savedReportIds.Contains(ESRreportID) Then
        Using RE As New Reports.ReportEngine(Me, ESRreportID, False, False)
          RE.PrintReport(False, "", 1)
        End Using
      End If
    End Sub

    ''' <summary>
    ''' Returns 0 when there is no bank account or the total is not positive (a total of 0 or -50
    ''' gives 0). Otherwise it returns the configured deposit-slip report ID, which may itself be 0.
    ''' </summary>
    Public Overrides Function GetPaymentPartReportId() As Int64
      Dim bankAccountId = Properties("SalesDocument_BankAccount_ID").ValueAsInt64
      If bankAccountId = 0 Then
        Return 0
      Else
        Dim totalAmount = Properties("SalesDocument_AmountTotal").ValueAsDecimal
        If totalAmount <= 0 Then
          Return 0
        End If
      End If

      Return Properties("SalesDocument_DepSlip_Report_ID").ValueAsInt64
    End Function

    <CallableAction()>
    Public Sub StartDeliveryOnPOS()
      ' Finds delivery notes, either ordinary or support-request ones, whose lines are tied to
      ' this invoice. A tie is a direct link from an invoice line to the delivery-note line, or an
      ' invoice line that shares the same source order line or the same source offer line.
      Dim builder = New StringBuilder
      builder.Append("SELECT deliveryNotes.SalesDocument_Number, deliveryNotes.SalesDocument_ID, deliveryNotes.SalesDocument_BOID")
      builder.Append(" FROM terpSalesDocumentsItems deliveryNoteLines")
      builder.Append(" JOIN terpSalesDocuments deliveryNotes ON deliveryNoteLines.SalesDocumentItem_SalesDocument_ID = deliveryNotes.SalesDocument_ID")
      builder.Append(" WHERE deliveryNotes.SalesDocument_BOID IN (").Append(Constants.Sales.Objects.DeliveryNote.Id).Append(",")
      builder.Append(Constants.Sales.Objects.SupportRequestDeliveryNote.Id).Append(")")
      builder.Append(" AND (")
      builder.Append("EXISTS (SELECT 1 FROM terpSalesDocumentsItems invoiceLines")
      builder.Append(" WHERE deliveryNoteLines.SalesDocumentItem_ID = invoiceLines.SalesDocumentItem_SourceDeliveryNote_SalesDocumentItem_ID")
      builder.Append(" AND invoiceLines.SalesDocumentItem_SalesDocument_ID = ").Append(ID).Append(")")
      builder.Append(" OR EXISTS (SELECT 1 FROM terpSalesDocumentsItems orderLines")
      builder.Append(" JOIN terpSalesDocumentsItems invoiceLines ON invoiceLines.SalesDocumentItem_SourceOrder_SalesDocumentItem_ID = orderLines.SalesDocumentItem_ID")
      builder.Append(" WHERE orderLines.SalesDocumentItem_ID = deliveryNoteLines.SalesDocumentItem_SourceOrder_SalesDocumentItem_ID")
      builder.Append(" AND invoiceLines.SalesDocumentItem_SalesDocument_ID = ").Append(ID).Append(")")
      builder.Append(" OR EXISTS (SELECT 1 FROM terpSalesDocumentsItems offerLines")
      builder.Append(" JOIN terpSalesDocumentsItems invoiceLines ON invoiceLines.SalesDocumentItem_SourceOffer_SalesDocumentItem_ID = offerLines.SalesDocumentItem_ID")
      builder.Append(" WHERE offerLines.SalesDocumentItem_ID = deliveryNoteLines.SalesDocumentItem_SourceOffer_SalesDocumentItem_ID")
      builder.Append(" AND invoiceLines.SalesDocumentItem_SalesDocument_ID = ").Append(ID).Append(")")
      builder.Append(")")

      Dim dt = Portal.GetTableNoCacheUpdate(builder.ToString())
      Dim packingWizard As DeliveryOnPOS
      ' If such delivery notes exist, the invoice is already being delivered by them, so an error
      ' lists them and no packing starts.
      If dt.RowCount > 0 Then
        Dim msg = String.Empty
        ' Lists at most three documents. At i=3 it appends ",..." and stops, giving for example "A
        ' 1,B 2,C 3,...".
        For i = 0 To dt.RowCount - 1
          If i > 0 Then
            msg &= ","
            If i > 2 Then
              msg &= "..."
              Exit For
            End If
          End If
          Dim documentBoid = CLng(dt.GetValue(i, "SalesDocument_BOID"))
          Dim documentNo = CInt(dt.GetValue(i, "SalesDocument_Number"))
          ' For support-request delivery notes the message names the linked case rather than the
          ' delivery note. If no case is found, the failure is only traced and that entry stays
          ' empty.
          If documentBoid = Constants.Sales.Objects.SupportRequestDeliveryNote.Id Then
            Dim documentId = CLng(dt.GetValue(i, "SalesDocument_ID"))
            Dim t = Portal.GetTable("SELECT Case_ID, Case_BOID, Case_Number FROM terpCases WHERE Case_DeliveryNote_SalesDocument_ID = " & documentId)
            If t.RowCount > 0 Then
              Dim caseBoid = CLng(t.GetValue(0, "Case_BOID"))
              Dim caseNo = CInt(t.GetValue(0, "Case_Number"))
              msg &= Portal.Cache.GetItemTextMedium(caseBoid) & " " & caseNo
            Else
              Portal.Trace.Log("Cannot find service order for delivery note " & documentId, Me)
            End If
          Else
            msg &= Portal.Cache.GetItemTextMedium(documentBoid) & " " & documentNo
          End If
        Next

        msg = String.Format(GetCaptionByKey("InvoiceHasDeliveryNote"), msg)
        MsgBox(msg, "Prime", MessageBoxStyle.Critical, MessageBoxButtonStyle.OKOnly, Nothing, "")
      Else
        ' An invoice still in process is first switched to delivering, locked and saved, so the
        ' packing wizard works on a stored, read-only document.
        If CLng(Properties("SalesDocument_Edit_Status_Dimension_ID").ManagedValue) = Constants.Sales.Dimensions.EditStatusInProcess.Id Then
          Properties("SalesDocument_Edit_Status_Dimension_ID").ManagedValue = Constants.Sales.Dimensions.EditStatusDelivering.Id
          SetReadOnly()
          Save()
        End If
        packingWizard = CreateItem(Constants.Warehouse.Objects.PackingOnPosWizard.Guid, False)
        packingWizard.Properties("Runtime_Source_Item_ID").Value = Properties("SalesDocument_ID").Value
        ' A confirmed and fully packed result marks the invoice as sent to the debtor. A cancelled
        ' wizard that packed nothing goes through SetInvoiceStatusChanged, which unpacks and
        ' reopens the invoice.
        If packingWizard.ShowDialog() = BusinessItem.BW2DialogResult.Ok Then
          If packingWizard.GetPackingStatus() = DeliveryOnPOS.PackingStatus.Packed Then
            SetStatusSentToDebtor()
          End If
        Else
          If packingWizard.GetPackingStatus() = DeliveryOnPOS.PackingStatus.NotPacked Then
            SetInvoiceStatusChanged()
          End If
        End If
      End If
    End Sub

    Protected Overrides Sub SetAccountRelatedProperties()
      MyBase.SetAccountRelatedProperties()

      ' A missing account table, or one with no rows, falls through to the registry default, as
      ' does an account whose reminder type is 0.
      If AccountTable IsNot Nothing Then
        If AccountTable.RowCount > 0 Then
          If AccountTable.GetValueAsInt64(0, "Account_Sales_Remind_Dimension_ID") <> 0 Then
            Properties("SalesDocument_SalesReminder_ID").ManagedValue = AccountTable.GetValue(0, "Account_Sales_Remind_Dimension_ID")
            Exit Sub
          End If
        End If
      End If

      Properties("SalesDocument_SalesReminder_ID").ManagedValue = Constants.Sales.Registry.DefaultReminderType.ValueId

    End Sub

    Protected Overrides Sub PrintDeliverableDocument()
      ' Deliverable printing is the invoice plus its payment part, without printing that part
      ' twice.
      PrintInvoiceESR()

    End Sub

    Protected Overrides Sub OnCreate()
      MyBase.OnCreate()
      ' Registers the menus that OnLayout places on the item grid toolbar and that OnMenuItemClick
      ' handles.
      Menus.Add("AddServicesToInvoice", "AchievementsToInvoice", "services_checked", "")
      Menus.Add("AddCreditorsToInvoice", "CreditorsToInvoice", "financials", "")
      Menus.Add("AddServiceOrderItemsToInvoice", "ServiceOrderItemsToInvoice", "CrmCustomerService", "")
    End Sub

    Protected Overrides Sub SetAutoNumberFilter()
      MyBase.SetAutoNumberFilter()
      ' Applied after the base call so invoices use their own numbering filter rather than the
      ' base one.
      Properties("Runtime_AutoNumberFilter").ManagedValue = "SalesDocument_Number_Invoice"
    End Sub

    Protected Overrides Sub OnLayout()
      MyBase.OnLayout()

      ' OnLayout can run more than once. The field guard keeps the cell and its three buttons from
      ' being added again.
      If m_ServicesToInvoiceCell < 0 Then
        Dim tg = CType(Host.Control($"TG{Prefix}DocumentItems"), TreeGrid)
        m_ServicesToInvoiceCell = tg.ToolBar.AddCell()
        tg.ToolBar.Add(Menus("AddServicesToInvoice"), False, m_ServicesToInvoiceCell)
        tg.ToolBar.Add(Menus("AddCreditorsToInvoice"), False, m_ServicesToInvoiceCell)
        tg.ToolBar.Add(Menus("AddServiceOrderItemsToInvoice"), False, m_ServicesToInvoiceCell)
      End If
    End Sub

    <CallableAction()> _
    Public Sub SetInvoiceStatusSentToDebtor()
      ' When this registry flag is set, lines for products of a certain product-variant object
      ' group must be delivered before the status can change.
      If Portal.RegistryEntryBoolean("4879dbe9-321b-46f7-9164-bd7ef86eca58") Then
        Dim builder = New StringBuilder
        ' Counts those invoice lines that have no direct delivery-note line and no delivery note
        ' of the given object type sharing their source order or offer line.
        builder.Append("SELECT COUNT(invoiceLines.SalesDocumentItem_ID) FROM terpSalesDocumentsItems invoiceLines")
        builder.Append(" JOIN terpProductsVariants ON ProductVariant_ID = SalesDocumentItem_ProductVariant_ID AND ProductVariant_BOID IN ([{GetBusinessObjectGroupMemberIDs(0490015d-86a2-4c5a-9d60-f784e0a560e8)}])")
        builder.Append(" WHERE SalesDocumentItem_SalesDocument_ID = ").Append(ID)
        builder.Append(" AND SalesDocumentItem_SourceDeliveryNote_SalesDocumentItem_ID IS NULL")
        builder.Append(" AND NOT EXISTS (SELECT 1 FROM terpSalesDocumentsItems deliveryNoteLines")
        builder.Append(" JOIN terpSalesDocuments deliveryNotes ON deliveryNotes.SalesDocument_ID = deliveryNoteLines.SalesDocumentItem_SalesDocument_ID")
        builder.Append(" AND deliveryNotes.SalesDocument_BOID = ").Append(Portal.GetItemIDByGUID("4bf5a123-8cee-46fa-b135-6c2ea558c3fc"))
        builder.Append(" WHERE deliveryNoteLines.SalesDocumentItem_SourceOrder_SalesDocumentItem_ID = invoiceLines.SalesDocumentItem_SourceOrder_SalesDocumentItem_ID")
        builder.Append(" OR deliveryNoteLines.SalesDocumentItem_SourceOffer_SalesDocumentItem_ID = invoiceLines.SalesDocumentItem_SourceOffer_SalesDocumentItem_ID)")
        ' Any such line cancels the status change by throwing after the message, so
        ' SetStatusSentToDebtor is not reached.
        If CInt(GetSQLValue(builder.ToString())) > 0 Then
          MsgBox("InvoiceWithoutRelationsShouldBePackedOnPos", "Prime", MessageBoxStyle.Critical, MessageBoxButtonStyle.OKOnly, Nothing, "")
          Throw New BW2CancelledException("InvoiceWithoutRelationsShouldBePackedOnPos", Nothing)
        End If
      End If
      SetStatusSentToDebtor()
    End Sub

    <CallableAction()> _
    Public Sub SetInvoiceStatusChanged()
      ' Only when delivery on POS is enabled can the invoice hold packed stock that must be
      ' released before it changes.
      If Constants.Sales.Registry.DeliveryOnPos.Value Then
        Dim builder As New StringBuilder
        ' Selects invoice lines that either have warehouse place items booked against them, or
        ' show a delivered quantity above 0 with no delivery note covering them, neither directly
        ' nor through a shared source order or offer line.
        builder.Append("SELECT SalesDocumentItem_ID, SalesDocumentItem_BOID, SalesDocumentItem_Delivered_Quantity, SalesDocumentItem_ProductVariant_ID, SalesDocumentItem_RequiresDelivery")
        builder.Append(", CASE WHEN EXISTS (SELECT 1 FROM terpWarehousesPlacesItems WHERE WarehousePlaceItem_Invoice_SalesDocumentItem_ID = SalesDocumentItem_ID) THEN 1 ELSE 0 END AS HasWarehouseItems")
        builder.Append(" FROM terpSalesDocumentsItems invoiceLines WHERE SalesDocumentItem_SalesDocument_ID = ").Append(ID)
        builder.Append(" AND (EXISTS (SELECT 1 FROM terpWarehousesPlacesItems WHERE WarehousePlaceItem_Invoice_SalesDocumentItem_ID = SalesDocumentItem_ID)")
        builder.Append(" OR ")
        builder.Append(" (SalesDocumentItem_Delivered_Quantity > 0 AND SalesDocumentItem_SourceDeliveryNote_SalesDocumentItem_ID IS NULL")
        builder.Append(" AND NOT EXISTS (SELECT 1 FROM terpSalesDocumentsItems deliveryNoteLines")
        builder.Append(" JOIN terpSalesDocuments deliveryNotes ON deliveryNotes.SalesDocument_ID = deliveryNoteLines.SalesDocumentItem_SalesDocument_ID")
        builder.Append(" AND deliveryNotes.SalesDocument_BOID = ").Append(Constants.Sales.Objects.DeliveryNote.Id)
        builder.Append(" WHERE deliveryNoteLines.SalesDocumentItem_SourceOrder_SalesDocumentItem_ID = invoiceLines.SalesDocumentItem_SourceOrder_SalesDocumentItem_ID")
        builder.Append(" OR deliveryNoteLines.SalesDocumentItem_SourceOffer_SalesDocumentItem_ID = invoiceLines.SalesDocumentItem_SourceOffer_SalesDocumentItem_ID)")
        builder.Append("))")
        Dim dt = Portal.GetTableNoCacheUpdate(builder.ToString())
        If dt.RowCount > 0 Then
          Dim editStatus = Properties(Constants.Sales.Properties.DocumentEditStatusDimensionId.Name).Value
          Dim status = CLng(Properties(Constants.Sales.Properties.DocumentStatusDimensionId.Name).Value)
          ' A released or checking invoice whose status is debtor or sent to debtor goes back to
          ' in process and delivering, and is locked and saved before unpacking.
          If editStatus = Constants.Sales.Dimensions.EditStatusReleased.Id OrElse editStatus = Constants.Sales.Dimensions.EditStatusChecking.Id Then
            If status = Constants.Sales.Dimensions.DocumentStatusDebtor.Id OrElse status = Constants.Sales.Dimensions.DocumentStatusSentToDebtor.Id Then
              Properties(Constants.Sales.Properties.DocumentStatusDimensionId.Name).ManagedValue = Constants.Sales.Dimensions.DocumentStatusInProcess.Id
              Properties(Constants.Sales.Properties.DocumentEditStatusDimensionId.Name).ManagedValue = Constants.Sales.Dimensions.EditStatusDelivering.Id
              SetReadOnly()
              Save()
            End If
          End If
          Dim autoPacking = New AutomaticPacking(Me, Nothing)
          Dim itemIds = New List(Of Int64)
          For i = 0 To dt.RowCount - 1
            itemIds.Add(dt.GetValue(i, Constants.Sales.Properties.ItemId.Name))
          Next
          ' All unpacking goes into one script inside a transaction that commits on execute, so
          ' the lines are unpacked together or not at all.
          Using dbs = Portal.CreateDBScript()
            dbs.AddBeginTransaction()
            dbs.AddCommitAllTransactionsOnExecute()

            Dim packingDocument As PackingDocument = New InvoicePackingDocument(Me, itemIds)
            ' The packing document is closed even when unpacking throws, and then the script is
            ' not executed.
            Try
              autoPacking.UnpackDocumentToDBScript(dbs, packingDocument)
            Finally
              packingDocument.Close()
            End Try

            dbs.Execute()
          End Using
        End If
      End If
      ' Always runs, whether or not anything was unpacked.
      SetStatusChanged()
    End Sub

    Public Sub SetStatusForGeneratedInvoice()
      ' Generated invoices are released only when this registry setting is on. Otherwise their
      ' status is left unchanged.
      If Constants.Sales.Registry.ReleaseGeneratedInvoices.Value Then
        SetStatusForSentToDebtor()
      End If
    End Sub

    Public Overrides Function CanDeleteSourceDocument(ByVal documentID As Long) As Boolean
      ' Depends only on this invoice's edit status, not on documentID. A source document may be
      ' deleted only while the invoice is in process.
      Return Me.Properties("SalesDocument_Edit_Status_Dimension_ID").ValueAsInt64 = Constants.Sales.Dimensions.EditStatusInProcess.Id
    End Function

    Protected Overrides Sub OnBeforeSetEditableStatus()
      MyBase.OnBeforeSetEditableStatus()
    End Sub

    Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As MouseButtons)
      MyBase.OnMenuItemClick(Key, button)
      Select Case Key
        Case "AddServicesToInvoice"
          ' Each add action first saves the invoice and runs only if the save succeeds. Data
          ' exceptions from the save or the action are passed to OnDataException rather than
          ' propagated.
          Try
            If Save() Then
              ServiceToInvoice()
            End If
          Catch ex As BW2DataException
            OnDataException(ex, False)
          End Try
        Case "AddCreditorsToInvoice"
          Try
            If Save() Then
              CreditorsToInvoice()
            End If
          Catch ex As BW2DataException
            OnDataException(ex, False)
          End Try
        Case "AddServiceOrderItemsToInvoice"
          Try
            If Save() Then
              ServiceOrderToInvoice()
            End If
          Catch ex As BW2DataException
            OnDataException(ex, False)
          End Try
      End Select
    End Sub

    Protected Overrides Sub OnControlEvent(sender As BW2Browser.Forms.Control, e As ControlEventArg)
      If sender.Name = "TGSalesDocumentItems" Then
        Dim tg = CType(sender, TreeGrid)
        If e.Name = "MenuItem.DeleteItem" Then
          ' ABS makes negative delivered quantities count as well. Lines with -2 and 2 sum to 4,
          ' not 0, so the warning still appears.
          Dim sql = "SELECT SUM(ABS(SalesDocumentItem_Delivered_Quantity)) FROM terpSalesDocumentsItems " &
                        " WHERE SalesDocumentItem_ID IN (" & String.Join(", ", tg.GetSelectedIDs()) & ")"
          If CDec(GetSQLValue(sql)) > 0 Then
            Dim interaction = ContainerFactory.GetItem(Of IInteractive)(Nothing)
            interaction.Init(Me)
            ' Only warns; the deletion itself continues through the base handler below.
            interaction.ShowInformation(New ShowInformationInfo With {.Message = "PossibleDeliveredItemDeletionWarning", .Title = "BW2ItemDeleteTitle", .IsExclamation = True})
          End If
        End If
      End If
      MyBase.OnControlEvent(sender, e)
    End Sub

    Protected Overrides Sub OnSyncUIState(ByVal reason As BW2Browser.BusinessObjects.BusinessProperty)
      MyBase.OnSyncUIState(reason)
      ' The extra menus follow the enabled state of the standard add-lines menu, so they are
      ' blocked whenever adding lines is blocked.
      Menus("AddServicesToInvoice").Enabled = Menus("AddDocumentItems").Enabled
      Menus("AddCreditorsToInvoice").Enabled = Menus("AddDocumentItems").Enabled
      Menus("AddServiceOrderItemsToInvoice").Enabled = Menus("AddDocumentItems").Enabled
    End Sub

    Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
      MyBase.OnPropertyChanged(sender, OldValue)
      Select Case sender.Name
        Case "SalesDocument_Date"
          ' A changed document date or payment condition recomputes the due date, with a different
          ' argument for the payment condition.
          SetDateDue()
        Case "SalesDocument_PaymentCondition_ID"
          SetDateDue(True)
      End Select
    End Sub

    Protected Overrides Sub SetDefaultValues()
      MyBase.SetDefaultValues()
      SetDateDue()
      ' New invoices start with a computed due date and the invoice-created status.
      Properties(Prefix & "Document_Invoice_Status_Dimension_ID").ManagedValue = InvoiceStatus.ID.InvoiceCreated
    End Sub

    Public Overrides Sub SetReceiverAddress(ByVal sourceDocument As DocumentBase)
      MyBase.SetReceiverAddress(sourceDocument)
      ' After the base address handling, the invoice-to address is also filled from the source
      ' document.
      SetReceiverAddress(sourceDocument, "Document_AddressInvoiceTo")
    End Sub

    Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
      ' An empty due date is rejected before the base checks only when the form has no control for
      ' it. With a control present, an empty value is not rejected here.
      If Properties("SalesDocument_DateDue").IsEmpty AndAlso (Properties("SalesDocument_DateDue").FindControl Is Nothing) Then
        Throw New BW2CancelledException("SalesInvoiceDocumentDateDueEmpty", Nothing)
      End If
      MyBase.OnBeforeSave(Cancel)
      If (Not Cancel) Then
        Dim DateDue = CDate(Properties("SalesDocument_DateDue").Value)
        ' A due date at the default date value counts as unset and passes. Otherwise a document
        ' dated the 10th with a due date on the 5th is cancelled.
        If DateDue > CDate(Nothing) AndAlso DateDue < DocumentDate Then
          Throw New BW2CancelledException("SalesPurchaseDocumentDateDueBeforeDate", Nothing)
        End If
      End If
    End Sub

    Protected Overrides Sub OnSaveInternal(ByVal dbs As DBScript, ByVal propertyResolver As Hashtable)
      MyBase.OnSaveInternal(dbs, propertyResolver)

      ' Only a changed document date is checked against closed booking periods. The query built
      ' for this company and date must return no rows for the script to succeed.
      If Properties("SalesDocument_Date").HasChanged Then
        dbs.AddMark("InvoiceDateInClosedBookingPeriod")
        dbs.AddCheck(CheckType.Empty, ReplaceSQL("[{SQLTemplate.FinancialDocuments.SelectOpeningDocumentsWithClosedPeriod(FDCompany=" & CompanyID & ", FDDate=" & BusinessProperty.GetTimeStamp(DocumentDate, DateFormat.ShortDate) & ")}]", True, Nothing, False))
        ' Clears the mark so that later checks in the same script do not carry this label.
        dbs.AddMark("")
      End If
    End Sub

    Public Shared Sub OnDeleteItem(ByVal ItemID As Int64, ByVal BOI As BusinessObjectInfo, ByVal DeleteInfo As DeleteInfo)
      ' Unchecked, hard and forced deletions skip this check. A normal deletion is refused when
      ' any invoice line has warehouse place items booked against it.
      If Not DeleteInfo.IsDeletingUnchecked AndAlso Not DeleteInfo.HardDelete AndAlso Not DeleteInfo.IsForceDelete(ItemID) Then
        Dim table = BOI.Portal.GetTableNoCacheUpdate(
                  $"SELECT SalesDocumentItem_ID FROM terpSalesDocumentsItems JOIN terpWarehousesPlacesItems ON WarehousePlaceItem_Invoice_SalesDocumentItem_ID = SalesDocumentItem_ID WHERE SalesDocumentItem_SalesDocument_ID = {ItemID}")
        If table.RowCount > 0 Then
          Dim info = CType(DeleteInfo.CustomItem("ActionCallerInfo"), ActionCallerInfo)
          If info IsNot Nothing Then
            ' Answers No for the calling multi-item action before the cancellation is thrown.
            info.MultiActionAnswer = MessageBoxButton.No
          End If
          Throw New BW2CancelledException("InvoiceWithStockItemsCannotBeDeleted")
        End If
      End If
      ' Reached only when the deletion was not refused, and then continues with the base delete
      ' handling.
      ReflectionInfo.InvokeBaseClass()
    End Sub

    Protected Overrides Sub SetReadOnly()
      MyBase.SetReadOnly()
      ' On an editable invoice the due date is locked according to the payment conditions. The
      ' reminder type is locked once the invoice has been saved (ID not 0).
      If Not [ReadOnly] Then
        SetDateDueReadOnlyByPaymentConditions()
        If ID <> 0 Then
          Properties("SalesDocument_SalesReminder_ID").ReadOnly = True
        End If
      End If

    End Sub

    Protected Overrides Function GetAccountContactIdForSetAddressDocumentTo(PropAddressToPostfix As String) As Long
      ' For the invoice-to address only, the account's default document recipient contact for this
      ' object type is preferred. An account of 0 or no configured contact falls back to the base
      ' choice.
      If ("Document_AddressInvoiceTo").Equals(PropAddressToPostfix, StringComparison.InvariantCultureIgnoreCase) Then
        Dim accountId As Long = GetAccountIdForSetAddressDocumentTo(PropAddressToPostfix)
        If accountId <> 0 Then
          Dim defaultDocumentRecipientContact As Int64 = DocumentRecipientLoader.GetDefaultDocumentRecipientContact(Portal, accountId, BusinessObject.ID)
          If (defaultDocumentRecipientContact <> 0) Then
            Return defaultDocumentRecipientContact
          End If
        End If
      End If
      Return MyBase.GetAccountContactIdForSetAddressDocumentTo(PropAddressToPostfix)
    End Function

    Public Overrides Function GetDefaultRecipientMailingAddress() As String
      ' A set invoice-to account takes precedence and is used with contact 0. Otherwise the base
      ' mailing address is returned.
      If Not Properties("SalesDocument_AddressInvoiceTo_Account_ID").IsEmpty Then
        Return DocumentRecipientLoader.GetDefaultRecipientMailingAddress(Portal, Properties("SalesDocument_AddressInvoiceTo_Account_ID").ValueAsInt64, 0, CompanySiteId, UniqueId.Boid)
      Else
        Return MyBase.GetDefaultRecipientMailingAddress()
      End If
    End Function

    Public Overrides Async Function GetDefaultEmailRecipient() As Task(Of DocumentRecipientData)
      ' Uses the invoice-to account with contact 0 when it is set. Otherwise it uses the
      ' document's own account and contact.
      If Not Properties("SalesDocument_AddressInvoiceTo_Account_ID").IsEmpty Then
        Return Await DocumentRecipientLoader.GetDefaultEmailRecipientAsync(Portal, Properties("SalesDocument_AddressInvoiceTo_Account_ID").ValueAsInt64, 0, UniqueId.Boid)
      Else
        Return Await DocumentRecipientLoader.GetDefaultEmailRecipientAsync(Portal, AccountId, AccountContactId, UniqueId.Boid)
      End If
    End Function

  End Class

End Namespace
