' Sales order document built on DocumentBase that adds demand handling and follow-up actions. When
' a saved order's edit status changes, OnSaveInternal queues SQL into the caller's DBScript:
' moving to released creates demand items for qualifying lines, and moving back to editing marks
' the order's in-process demands as deleted. The callable actions open transfer or wizard items
' that derive delivery notes, invoices, purchase orders and assembling orders, and they generate
' requisition notes after checking for existing purchase documents or demands. SetInProcess and
' SetReleased switch the edit status, and SetInProcess can refuse while dependent documents exist.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Interfaces
Imports OblaTec.BW2Browser.Properties
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BusinessSuite.SalesPurchaseBase
Imports Nortavex.Business


Namespace Sales.Documents

  Public Class Order
    Inherits DocumentBase

#Region "Class-Functions"

    Protected Overrides Sub SetAutoNumberFilter()
      ' The base filter is set first so that this override replaces its value and order numbering
      ' uses the "SalesDocument_Number_Order" filter.
      MyBase.SetAutoNumberFilter()

      Properties("Runtime_AutoNumberFilter").ManagedValue = "SalesDocument_Number_Order"
    End Sub

#End Region 'Class-Functions

    Protected Overrides Sub OnSaveInternal(dbs As DBScript, propertyResolver As Hashtable)
      ' The base save runs first, so its script steps come before any demand SQL queued below.
      MyBase.OnSaveInternal(dbs, propertyResolver)

      ' With ID 0 there is no document row for demand rows to reference, so nothing is queued.
      If ID = 0 Then Return

      ' Demand work happens only when the edit status actually changed in this save, so re-saving
      ' an already released order does not create a second set of demands.
      If Not Properties("SalesDocument_Edit_Status_Dimension_ID").HasChanged Then Return

      Dim status As Long = Properties("SalesDocument_Edit_Status_Dimension_ID").ValueAsInt64

      ' Back to editing removes demands and released creates them; any other status value queues
      ' nothing.
      If status = DocumentEditStatus.ID.Editing Then
        DeleteDemandsOnRevokeReleaseToDBScript(dbs)

      ElseIf status = DocumentEditStatus.ID.Released Then
        CreateDemandsOnReleaseToDBScript(dbs)
      End If
    End Sub

    Protected Overridable Sub DeleteDemandsOnRevokeReleaseToDBScript(dbs As DBScript)
      ' The same registry switch guards creation, so when it is set neither creation nor deletion
      ' happens.
      If Constants.Warehouse.Registry.SuppressDemandGenerationOnSalesOrderRelease.Value Then Return

      Dim dateString As String = BusinessProperty.GetTimeStamp(Date.Today, DateFormat.ShortDate)
      Dim deleteCaption As String = GetCaptionByKey("OrderPositionDeleted")
      Dim sql As String = "UPDATE terpProductsVariantsDemandsItems SET "
      sql &= "ProductVariantDemandItem_Status_Dimension_ID=" & Constants.Warehouse.Dimensions.DemandStatusDeleted.Id
      ' Single quotes in the caption are doubled so the text cannot end the SQL string literal
      ' early.
      sql &= ", ProductVariantDemandItem_DeleteReason='" & deleteCaption.Trim().Replace("'", "''") & "'"
      sql &= ", ProductVariantDemandItem_DateDelete=" & dateString
      sql &= ", ProductVariantDemandItem_Delete_User_ID=" & Portal.User.ID
      ' Rows are not removed but marked with the deleted status, a reason, the date and the
      ' current user, and only rows still in process for this order are touched; demands in any
      ' other status keep their state.
      sql &= " WHERE ProductVariantDemandItem_SalesDocument_ID=" & ID &
        " AND ProductVariantDemandItem_Status_Dimension_ID=" & Constants.Warehouse.Dimensions.DemandStatusInProcess.Id

      ' The statement is only queued here and runs when the DBScript executes together with the
      ' document save.
      dbs.AddSQL(sql)
    End Sub

    Protected Overridable Sub CreateDemandsOnReleaseToDBScript(dbs As DBScript)
      If Constants.Warehouse.Registry.SuppressDemandGenerationOnSalesOrderRelease.Value Then Return

      Dim companySiteId As Long = Properties("SalesDocument_CompanySite_ID").ValueAsInt64
      ' Picks this order's lines whose variant is a purchase part requiring disposition, but skips
      ' variants that use the order-point disposition method at the order's company site. Example:
      ' three lines, two qualifying variants, one of which is order-point at that site, gives one
      ' row and therefore one demand.
      Dim sql As String = $"SELECT ProductVariant_ID, SalesDocumentItem_ID, SalesDocumentItem_Quantity, SalesDocumentItem_Product_ID
FROM terpSalesDocumentsItems
JOIN terpProductsVariants ON SalesDocumentItem_ProductVariant_ID=ProductVariant_ID WHERE SalesDocumentItem_SalesDocument_ID = {ID}
AND ProductVariant_PartPurchase = 1 AND ProductVariant_RequiresDisposition = 1
AND NOT EXISTS (
 SELECT ProductVariantDisposition_ID
 FROM terpProductsVariantsDispositions
 WHERE ProductVariantDisposition_ProductVariant_ID=ProductVariant_ID AND ProductVariantDisposition_CompanySite_ID = {companySiteId}
 AND ProductVariantDisposition_Method_Dimension_ID = {Constants.Warehouse.Dimensions.ProductDispositionMethodOrderPoint.Id}
)"
      Dim table As Table = GetTable(sql)

      If table.RowCount <= 0 Then Return

      For i As Integer = 0 To table.RowCount - 1
        ' One demand per returned line, copying variant, product and quantity, linking back to the
        ' order and the line, and starting in process with the sales-order type; it is saved into
        ' the same script, so it commits with the order.
        Dim item = Portal.CreateItem(Constants.Warehouse.Objects.Demand.Guid, True)
        item.Properties("ProductVariantDemandItem_Company_ID").ManagedValue = CompanyId
        item.Properties("ProductVariantDemandItem_CompanySite_ID").ManagedValue = companySiteId
        item.Properties("ProductVariantDemandItem_ProductVariant_ID").ManagedValue = CType(table.GetValue(i, "ProductVariant_ID"), Long)
        item.Properties("ProductVariantDemandItem_Product_ID").ManagedValue = CType(table.GetValue(i, "SalesDocumentItem_Product_ID"), Long)
        item.Properties("ProductVariantDemandItem_Quantity").ManagedValue = CType(table.GetValue(i, "SalesDocumentItem_Quantity"), Decimal)
        item.Properties("ProductVariantDemandItem_Personnel_ID").ManagedValue = Portal.User.ID
        item.Properties("ProductVariantDemandItem_Status_Dimension_ID").ManagedValue = Constants.Warehouse.Dimensions.DemandStatusInProcess.Id
        item.Properties("ProductVariantDemandItem_Type_Dimension_ID").ManagedValue = Constants.Warehouse.Dimensions.DemandTypeSalesOrder.Id
        item.Properties("ProductVariantDemandItem_SalesDocument_ID").ManagedValue = ID
        item.Properties("ProductVariantDemandItem_SalesDocumentItem_ID").ManagedValue = CType(table.GetValue(i, "SalesDocumentItem_ID"), Long)
        item.SaveAndCloseToDBScript(dbs, False)
      Next
    End Sub

    <BusinessObjects.CallableAction(CallableActionMode.None)>
    Public Sub ProcessToDeliveryNote()
      ' Opens the transfer item without blocking and hands it the source ID, object GUID, target
      ' delivery-note GUID, subject and number through Runtime_ properties; the conversion itself
      ' happens in that item.
      Dim item = CreateItem(Constants.Sales.Objects.TransferToDeliveryNote.Guid, False)
      item.Properties("Runtime_Source_Item_ID").Value = ID
      item.Properties("Runtime_Source_BusinessObject_Guid").Value = BusinessObject.GUID
      item.Properties("Runtime_Target_BusinessObject_Guid").Value = Constants.Sales.Objects.DeliveryNote.Guid
      item.Properties("Runtime_Source_Subject").Value = Properties(Prefix & "Document_Subject").Value
      item.Properties("Runtime_Source_Number").Value = Properties(Prefix & "Document_Number").Value
      item.Show()
    End Sub

    <BusinessObjects.CallableAction(CallableActionMode.None)>
    Public Sub ProcessToInvoice()
      ' Same handoff as ProcessToDeliveryNote, with the invoice object as target.
      Dim item = CreateItem(Constants.Sales.Objects.TransferToInvoice.Guid, False)
      item.Properties("Runtime_Source_Item_ID").Value = ID
      item.Properties("Runtime_Source_BusinessObject_Guid").Value = BusinessObject.GUID
      item.Properties("Runtime_Target_BusinessObject_Guid").Value = Constants.Sales.Objects.Invoice.Guid
      item.Properties("Runtime_Source_Subject").Value = Properties(Prefix & "Document_Subject").Value
      item.Properties("Runtime_Source_Number").Value = Properties(Prefix & "Document_Number").Value
      item.Show()
    End Sub

    <BusinessObjects.CallableAction(CallableActionMode.SharedAction)>
    Public Shared Sub GenerateRequisitionNotes(aci As ActionCallerInfo)
      ' An empty selection does nothing.
      If aci.RelatedItemIDRange.Length <= 0 Then Return

      Dim statusReleased As Long = Portal.CurrentInstance.GetItemIDbyGUID("3f7ad2d2-8d4e-4cd6-9d1c-99c27f3166e6")
      Dim sqlWithPODoc As String = "SELECT COUNT(1) FROM terpPurchaseDocumentsItems"
      sqlWithPODoc &= " JOIN terpPurchaseDocuments ON PurchaseDocument_ID = PurchaseDocumentItem_PurchaseDocument_ID"
      sqlWithPODoc &= " JOIN terpItemsAdditionalRelations ON ItemAdditionalRelation_Related_Item_ID = PurchaseDocumentItem_ID"
      sqlWithPODoc &= " JOIN terpSalesDocumentsItems ON SalesDocumentItem_ID = ItemAdditionalRelation_Item_ID"
      ' Counts purchase lines whose document status differs from statusReleased and that are
      ' related to lines of the selected orders, or to lines of the documents those orders' lines
      ' were taken from as offers. Any hit aborts the whole action with a message, even if only
      ' one selected order is affected.
      sqlWithPODoc &= " WHERE PurchaseDocument_Edit_Status_Dimension_ID <> " & statusReleased
      sqlWithPODoc &= " AND ("
      sqlWithPODoc &= " SalesDocumentItem_SalesDocument_ID IN (" & TextConverter.Join(aci.RelatedItemIDRange, ",") & ")"
      sqlWithPODoc &= " OR SalesDocumentItem_SalesDocument_ID IN ("
      sqlWithPODoc &= "  SELECT SalesDocumentItem_SalesDocument_ID FROM terpSalesDocumentsItems"
      sqlWithPODoc &= "  WHERE SalesDocumentItem_ID IN"
      sqlWithPODoc &= "  (SELECT SalesDocumentItem_SourceOffer_SalesDocumentItem_ID FROM terpSalesDocumentsItems WHERE SalesDocumentItem_SalesDocument_ID IN (" & TextConverter.Join(aci.RelatedItemIDRange, ",") & ")))"
      sqlWithPODoc &= ")"
      If CInt(Portal.CurrentInstance.GetSQLValue(sqlWithPODoc)) > 0 Then
        'Purchase Requisition Note already in use, or linked Purchase Orders already created
        Portal.CurrentInstance.Application.StartItem.MsgBox("GeneratePurchaseOrder_PurchaseOrdersExist", "GeneratePurchaseOrder_PurchaseOrdersExistTitle", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing, "")
        Return
      End If

      Dim statusDeleted As Long = Portal.CurrentInstance.GetItemIDbyGUID("6c90012a-72b5-49f7-a846-216ab5aea962")
      ' An order is kept when at least one of its lines, or the order itself if it has no lines,
      ' finds no non-deleted demand on its source offer document. Example: order 10 whose only
      ' line comes from an offer with a live demand is dropped; order 11 with no offer lines is
      ' kept.
      Dim tbl = Portal.CurrentInstance.GetTable("SELECT DISTINCT sd.SalesDocument_ID AS sdOrder_ID FROM terpSalesDocuments AS sd" &
                                                " LEFT JOIN terpSalesDocumentsItems AS sdiOrder ON sd.SalesDocument_ID = sdiOrder.SalesDocumentItem_SalesDocument_ID" &
                                                " LEFT JOIN terpSalesDocumentsItems AS sdiOffer ON sdiOrder.SalesDocumentItem_SourceOffer_SalesDocumentItem_ID = sdiOffer.SalesDocumentItem_ID" &
                                                " LEFT JOIN terpProductsVariantsDemandsItems AS pvd ON sdiOffer.SalesDocumentItem_SalesDocument_ID = pvd.ProductVariantDemandItem_SalesDocument_ID" &
                                                " AND pvd.ProductVariantDemandItem_Status_Dimension_ID <> " & statusDeleted &
                                                " WHERE sd.SalesDocument_ID IN (" & TextConverter.Join(aci.RelatedItemIDRange, ",") & ")" &
                                                " AND pvd.ProductVariantDemandItem_ID IS NULL")

      ' handling only distinct documents
      Dim newSalesOrderIds As New List(Of Long)
      For i As Integer = 0 To tbl.RowCount - 1
        Dim sdOrderID As Long = CType(tbl.GetValue(i, "sdOrder_ID"), Long)
        newSalesOrderIds.Add(sdOrderID)
      Next

      ' The helper receives the full selection and the kept IDs; the returned numbers only feed a
      ' warning, and generation still continues for the kept orders.
      Dim numbersToIgnore As List(Of Long) = SalesDocumentHelper.GetSalesDocumentNumbersToIgnore(aci.RelatedItemIDRange, newSalesOrderIds)
      If numbersToIgnore.Count > 0 Then
        Dim warningMessage As String = String.Format(Portal.CurrentInstance.Application.StartItem.GetCaptionByKey("GenerateRequisitionNotes_RelatedRequisitionNotesFromOffer"), TextConverter.Join(numbersToIgnore.ToArray(), ", "))
        Portal.CurrentInstance.Application.StartItem.MsgBox(warningMessage, "GenerateRequisitionNotes", Forms.MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing, "")
      End If

      ' Only the filtered IDs are passed, and the call happens even when the list is empty.
      SalesDocumentHelper.GenerateRequisitionNotes(newSalesOrderIds.ToArray())
    End Sub

    <BusinessObjects.CallableAction(CallableActionMode.None)>
    Public Sub GeneratePurchaseOrder()

      Dim statusDeleted As Long = Portal.CurrentInstance.GetItemIDbyGUID("6c90012a-72b5-49f7-a846-216ab5aea962")
      ' Refuses when a non-deleted demand exists for this order or for the documents its lines
      ' were taken from as offers. statusDeleted comes from the same GUID as in
      ' GenerateRequisitionNotes.
      Dim sqlWithReq As String = "SELECT COUNT(1) FROM terpProductsVariantsDemandsItems WHERE"
      sqlWithReq &= " ProductVariantDemandItem_Status_Dimension_ID <> " & statusDeleted
      sqlWithReq &= " AND ("
      sqlWithReq &= "ProductVariantDemandItem_SalesDocument_ID = " & ID
      sqlWithReq &= " OR ProductVariantDemandItem_SalesDocument_ID IN"
      sqlWithReq &= " (SELECT SalesDocumentItem_SalesDocument_ID FROM terpSalesDocumentsItems"
      sqlWithReq &= " WHERE SalesDocumentItem_ID IN"
      sqlWithReq &= " (SELECT SalesDocumentItem_SourceOffer_SalesDocumentItem_ID FROM terpSalesDocumentsItems WHERE SalesDocumentItem_SalesDocument_ID = " & ID & "))"
      sqlWithReq &= ")"
      If CInt(GetSQLValue(sqlWithReq)) > 0 Then
        'Purchase Requisition Note already exists, cannot recreate
        MsgBox("GeneratePurchaseOrder_ReqNotesExist", "GeneratePurchaseOrder_ReqNotesExistTitle", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing, "")
        Return
      End If

      Dim statusPOClosed As Long = Portal.GetItemIDbyGUID("3f7ad2d2-8d4e-4cd6-9d1c-99c27f3166e6")
      ' Looks for a line of this order whose source offer line is related to a purchase line in a
      ' document whose status differs from statusPOClosed; TOP 1 is used because only existence
      ' matters.
      Dim sql As String = "SELECT TOP 1 sdi1.SalesDocumentItem_SalesDocument_ID AS sdOrder_ID" &
        " FROM terpSalesDocumentsItems AS sdi1" &
        " JOIN terpSalesDocumentsItems AS sdi2 ON sdi1.SalesDocumentItem_SourceOffer_SalesDocumentItem_ID = sdi2.SalesDocumentItem_ID" &
        " JOIN terpItemsAdditionalRelations ON sdi2.SalesDocumentItem_ID = ItemAdditionalRelation_Item_ID" &
        " JOIN terpPurchaseDocumentsItems ON ItemAdditionalRelation_Related_Item_ID = PurchaseDocumentItem_ID" &
        " JOIN terpPurchaseDocuments ON PurchaseDocumentItem_PurchaseDocument_ID = PurchaseDocument_ID AND PurchaseDocument_Edit_Status_Dimension_ID <> " & statusPOClosed &
        " WHERE sdi1.SalesDocumentItem_SalesDocument_ID = " & ID
      Dim purchaseOrderID As Object = Portal.GetSQLValue(sql)
      If purchaseOrderID IsNot Nothing Then
        'Purchase Order already exists or not closed yet
        Dim numbersToIgnore As List(Of Long) = SalesDocumentHelper.GetSalesDocumentNumbersToIgnore({ID}, New List(Of Long))
        ' If the helper returns no numbers, the method ends silently, with neither a warning nor
        ' the wizard.
        If numbersToIgnore.Count > 0 Then
          Dim warningMessage As String = String.Format(Portal.CurrentInstance.Application.StartItem.GetCaptionByKey("GeneratePurchaseOrder_RelatedPurchaseOrderFromOffer"), TextConverter.Join(numbersToIgnore.ToArray(), ", "))
          Portal.CurrentInstance.Application.StartItem.MsgBox(warningMessage, "GeneratePurchaseOrder", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing, "")
          Return
        End If
      Else
        ' The wizard opens modally with the same Runtime_ handoff as the transfer actions,
        ' targeting the purchase order object.
        Dim item = Portal.CurrentInstance.CreateItem(Constants.Purchase.Objects.GeneratePurchaseOrderWizard.Guid, False)
        item.Properties("Runtime_Source_Item_ID").Value = ID
        item.Properties("Runtime_Source_BusinessObject_Guid").Value = BusinessObject.GUID
        item.Properties("Runtime_Target_BusinessObject_Guid").Value = Constants.Purchase.Objects.Order.Guid
        item.Properties("Runtime_Source_Subject").Value = Properties(Prefix & "Document_Subject").Value
        item.Properties("Runtime_Source_Number").Value = Properties(Prefix & "Document_Number").Value
        item.ShowDialog()
      End If
    End Sub

    <BusinessObjects.CallableAction(CallableActionMode.None)>
    Public Sub GenerateAssemblingOrders()
      ' Opens the item from a fixed GUID modally, passing only this order's ID.
      Dim item = Portal.CurrentInstance.CreateItem("6299ae0c-3334-4f9b-a01d-206bb186cc23", False)
      item.Properties("Runtime_SalesDocument_ID").Value = ID
      item.ShowDialog()
    End Sub

    <BusinessObjects.CallableAction(CallableActionMode.None Or CallableActionMode.None)>
    Public Sub SetInProcess()
      ' When the setting is on, the order cannot return to editing while documents whose lines
      ' were sourced from this order's lines have a status other than the one from the GUID
      ' placeholder.
      If Constants.Sales.Registry.DeliveryNoteWithDependenciesRestrictionsSetting.Value Then

        Dim sourceOrderDocsSQL = "SELECT SalesDocument_Number" &
        " FROM terpSalesDocumentsItems dependentLines" &
        " JOIN terpSalesDocuments dependentDocs ON dependentDocs.SalesDocument_ID = dependentLines.SalesDocumentItem_SalesDocument_ID" &
        " JOIN terpSalesDocumentsItems thisOrderLines ON thisOrderLines.SalesDocumentItem_ID = dependentLines.SalesDocumentItem_SourceOrder_SalesDocumentItem_ID" &
        " WHERE thisOrderLines.SalesDocumentItem_SalesDocument_ID = " & ID &
        " AND dependentDocs.SalesDocument_Edit_Status_Dimension_ID <> [{GetItemIDbyGuid(3f7ad2d2-8d4e-4cd6-9d1c-99c27f3166e6)}]"

        ' ReplaceSQL resolves the bracketed GetItemIDbyGuid placeholder before the query runs.
        Dim sourceOrderDocsTbl = Portal.GetTableNoCacheUpdate(ReplaceSQL(sourceOrderDocsSQL, False, Nothing, False))
        If sourceOrderDocsTbl.RowCount > 0 Then
          Dim o As String = String.Empty
          For row As Integer = 0 To sourceOrderDocsTbl.RowCount - 1
            If row > 0 Then
              o &= ","
            End If
            ' Numbers are cast to Long and joined with commas without spaces, for example
            ' "1001,1002".
            o &= CType(sourceOrderDocsTbl.GetValue(row, 0), Long)
          Next
          o = String.Format(GetCaptionByKey("SalesOrderCannotBeReopenedDueToDependencies"), o)

          ' The exception stops the action before any status change or save.
          Throw New BW2CancelledException(o, Nothing)
        End If

      End If

      ' The demand check runs before the status change. The save afterwards goes through
      ' OnSaveInternal, which sees the changed status and queues demand deletion.
      DocumentBase.CheckDemandItems(Portal, ActionCallerInfo)
      Properties($"{Prefix}Document_Edit_Status_Dimension_ID").ManagedValue = DocumentEditStatus.ID.Editing
      SetReadOnly()
      Save()
    End Sub

    <BusinessObjects.CallableAction(CallableActionMode.None Or CallableActionMode.None)>
    Public Sub SetReleased()
      ' Unlike SetInProcess, nothing is saved here; demands are created only when the document is
      ' later saved and OnSaveInternal sees the change to released.
      Properties("SalesDocument_Edit_Status_Dimension_ID").ManagedValue = DocumentEditStatus.ID.Released
      SetReadOnly()
    End Sub

    Protected Overrides Sub SetDefaultValues()
      MyBase.SetDefaultValues()
      ' After the base defaults, new orders start with the not-invoiced status.
      Properties($"{Prefix}Document_Invoice_Status_Dimension_ID").ManagedValue = InvoiceStatus.ID.NotInvoiced
    End Sub

    Protected Overrides Function TargetDateEditableAfterRelease() As Boolean
      ' Returning True keeps the target date editable after release.
      Return True
    End Function

  End Class
End Namespace
