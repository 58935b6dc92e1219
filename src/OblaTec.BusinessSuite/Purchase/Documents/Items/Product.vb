' Purchase document product line. On create it links a new line to its parent document, adds a
' runtime reclaimable-tax field and, for saved lines, finds the line it was copied from. The
' reclaimable amount is recalculated on create and whenever the tax amount or tax code changes.
' Before a save it enforces the warehouse and negative-quantity rules. The shared OnDeleteItem
' queues SQL that reopens source lines and documents, refreshes totals and releases linked demand
' items.
Namespace Purchase.Documents.Items
Public Class Product
    Inherits SalesPurchaseBase.Documents.Items.ProductBase

#Region "Overridables"
    Protected Overrides Sub OnCreate()
        ' Only a new line (ID 0) takes the parent's document ID; saved lines keep their stored
        ' link.
        If ID = 0 Then
            Properties("PurchaseDocumentItem_PurchaseDocument_ID").Value = Parent.Properties("PurchaseDocument_ID").Value
        End If

        ' The runtime field must exist before SetAmountTaxReclaimable writes to it at the end of
        ' OnCreate.
        Properties.Add("Runtime_AmountTaxReclaimable", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True)

        MyBase.OnCreate()

        ' Only saved lines have stored source links. An order source wins over an offer source;
        ' with neither, Source_ID stays 0 and DocumentCode is left as it was.
        If ID <> 0 Then
            Source_ID = Properties("PurchaseDocumentItem_SourceOrder_PurchaseDocumentItem_ID").Value
            If Source_ID <> 0 Then
                DocumentCode = "Order"
            Else
                Source_ID = Properties("PurchaseDocumentItem_SourceOffer_PurchaseDocumentItem_ID").Value
                If Source_ID <> 0 Then
                    DocumentCode = "Offer"
                End If
            End If
        End If

        Menus.Add("SaveAndNew", "SaveAndNew", "GenSaveNew", "TTTSaveAndNew")

        ' Runs on every create, so the runtime field is filled even before any property changes.
        SetAmountTaxReclaimable()
        SetReadOnly()
    End Sub

    Protected Overrides Sub OnFillToolBar()
        MyBase.OnFillToolBar()
        AddSaveNewButtonToToolbar()
    End Sub

    Protected Overrides Sub OnPropertyChanged(sender As BW2Browser.BusinessObjects.BusinessProperty, OldValue As Object)
        MyBase.OnPropertyChanged(sender, OldValue)
        ' Only the two inputs of the reclaimable amount trigger a recalculation; other changes
        ' leave it as it is.
        Select Case sender.Name
            Case "PurchaseDocumentItem_AmountTax",
                 "PurchaseDocumentItem_Taxcode_ID"
                SetAmountTaxReclaimable()
        End Select
    End Sub

    Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
        MyBase.OnBeforeSave(Cancel)

        ' The checks are skipped once the base has set Cancel. An order line that requires
        ' delivery cannot be saved while the order has no warehouse (0).
        If Not Cancel AndAlso Parent IsNot Nothing AndAlso TypeOf Parent Is Order AndAlso
           Properties("PurchaseDocumentItem_RequiresDelivery").Value AndAlso
           CLng(Parent.Properties("PurchaseDocument_Warehouse_ID").Value) = 0 Then
            Throw New BW2Browser.BusinessObjects.BW2CancelledException("PurchaseOrderProductLineRequiresWarehouse")
        End If

        ' Negative quantities are rejected only when the parent's business object belongs to the
        ' prohibiting group; a quantity of 0 passes.
        If Not Cancel AndAlso Parent IsNot Nothing AndAlso CDec(Properties("PurchaseDocumentItem_Quantity").Value) < 0 AndAlso Nortavex.Business.Constants.Purchase.Groups.DocumentsProhibitingNegativeLineQuantity.IsMember(Parent.BusinessObject.ID) Then
            Throw New BW2Browser.BusinessObjects.BW2CancelledException("NegativeQuantityProhibited")
        End If
    End Sub
#End Region

#Region "Privates"

    Private Sub SetAmountTaxReclaimable()
        Dim TaxCalculator As Nortavex.Business.Taxes.ITaxCalculator = Nortavex.ContainerFactory.GetItem(Of Nortavex.Business.Taxes.ITaxCalculator)()
        Dim TaxcodeID As Long = Properties("PurchaseDocumentItem_Taxcode_ID").ValueAsInt64
        ' The tax amount is multiplied by the tax code's quota and rounded to 2 places. Decimal
        ' Math.Round uses banker's rounding, so 4.69 × 0.5 = 2.345 becomes 2.34.
        Properties("Runtime_AmountTaxReclaimable").Value = Math.Round(CDec(Properties("PurchaseDocumentItem_AmountTax").Value) * TaxCalculator.GetQuota(TaxcodeID), 2)
    End Sub

#End Region

#Region "Privates"

    ''' <summary>
    ''' Every result-set key is suffixed with the item ID, so deleting several lines through one
    ''' DeleteInfo keeps their placeholders apart. The sourceid query returns a row only when the
    ''' line has a delivery-note or order source, and a delivery-note source takes precedence.
    ''' </summary>
    Public Shared Sub OnDeleteItem(ItemID As Long, BOI As BW2Browser.Infos.BusinessObjectInfo, DeleteInfo As BW2Browser.DeleteInfo)

        '//De-link delivery note from order
        DeleteInfo.AddSelect("sourceid_" & ItemID, "SELECT COALESCE(PurchaseDocumentItem_SourceDeliveryNote_PurchaseDocumentItem_ID,PurchaseDocumentItem_SourceOrder_PurchaseDocumentItem_ID) AS Source_ID FROM terpPurchaseDocumentsItems WHERE PurchaseDocumentItem_ID=" & ItemID & " AND COALESCE(PurchaseDocumentItem_SourceDeliveryNote_PurchaseDocumentItem_ID,PurchaseDocumentItem_SourceOrder_PurchaseDocumentItem_ID) IS NOT NULL")
        ' Exceptions are ignored here, because the placeholder has no value when sourceid returned
        ' no row.
        DeleteInfo.AddSelectIgnoreException("sourcedocid_" & ItemID, "SELECT PurchaseDocumentItem_PurchaseDocument_ID AS PurchaseDocument_ID FROM terpPurchaseDocumentsItems WHERE PurchaseDocumentItem_ID=[{ResultSet.sourceid_" & ItemID & ".Source_ID}]")
        DeleteInfo.AddSelect("docid_" & ItemID, "SELECT PurchaseDocumentItem_PurchaseDocument_ID FROM terpPurchaseDocumentsItems WHERE PurchaseDocumentItem_ID=" & ItemID)
        ' The statements up to AddEndIf run only when sourceid produced a row: the source line is
        ' marked not completed, and its document moves from Closed back to InProcess.
        DeleteInfo.AdditionalDBScript.AddIf(BW2Global.DBCondition.NonEmpty, "sourceid_" & ItemID)
        DeleteInfo.AdditionalDBScript.AddSQL("UPDATE terpPurchaseDocumentsItems SET PurchaseDocumentItem_Completed=0 WHERE PurchaseDocumentItem_ID=[{ResultSet.sourceid_" & ItemID & ".Source_ID}]")
        BOI.Portal.PostServerEvent(DeleteInfo.AdditionalDBScript, BW2Global.ServerEventEnum.UpdateEvent, "[{ResultSet.sourceid_" & ItemID & ".Source_ID}]")
        ' The status condition limits the change to Closed documents, so documents already in
        ' other states keep them.
        DeleteInfo.AdditionalDBScript.AddSQL("UPDATE terpPurchaseDocuments SET PurchaseDocument_Status_Dimension_ID=" & DocumentBase.DocumentStatus.ID.InProcess & " WHERE PurchaseDocument_Status_Dimension_ID=" & DocumentBase.DocumentStatus.ID.Closed & " AND PurchaseDocument_ID=[{ResultSet.sourcedocid_" & ItemID & ".PurchaseDocument_ID}]")
        BOI.Portal.PostServerEvent(DeleteInfo.AdditionalDBScript, BW2Global.ServerEventEnum.UpdateEvent, "[{ResultSet.sourcedocid_" & ItemID & ".PurchaseDocument_ID}]")
        DeleteInfo.AdditionalDBScript.AddEndIf()

        ' Runs unconditionally, so the deleted line's own document gets its totals recalculated.
        SalesPurchaseBase.Documents.DocumentBase.RefreshAmounts(DeleteInfo.AdditionalDBScript, "Purchase", "[{ResultSet.docid_" & ItemID & ".PurchaseDocumentItem_PurchaseDocument_ID}]")

        ' Demand items tied to this line return from Ordered to Released; items in other statuses
        ' keep their status, and all of them lose their document and line links.
        DeleteInfo.AdditionalDBScript.AddSQL("UPDATE terpProductsVariantsDemandsItems SET ProductVariantDemandItem_Status_Dimension_ID=CASE WHEN ProductVariantDemandItem_Status_Dimension_ID=" & SalesPurchaseBase.DemandItemStatus.ID.Ordered & " THEN " & SalesPurchaseBase.DemandItemStatus.ID.Released & " ELSE ProductVariantDemandItem_Status_Dimension_ID END, ProductVariantDemandItem_PurchaseDocument_ID=NULL, ProductVariantDemandItem_PurchaseDocumentItem_ID=NULL WHERE ProductVariantDemandItem_PurchaseDocumentItem_ID=" & ItemID)

        BW2Browser.Tools.ReflectionInfo.InvokeBaseClass()
    End Sub

#End Region

End Class
End Namespace
