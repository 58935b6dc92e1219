' Warehouse master record that refuses changes while the warehouse is still in use. A change of
' company site is rejected on save once any sales document item, purchase document or product
' variant refers to the warehouse. Deactivation is rejected while CanDeactivateWarehouse finds
' stock, open documents, open demands, or product-variant or shop assignments for it. Activation
' is not checked.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports Nortavex.Business.Constants

Namespace Warehouse
  Public Class WarehouseMasterData
    Inherits BusinessSuiteBase

    Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
      Dim sqlText As String = String.Empty
      MyBase.OnBeforeSave(Cancel)
      ' Only a change of company site triggers the check. The count is nonzero when this warehouse
      ' is referenced, and CBool turns that into True.
      If Me.Properties("Warehouse_CompanySite_ID").HasChanged Then
        sqlText = ("SELECT COUNT(Warehouse_ID) AS CountOfID FROM terpWarehouses WHERE Warehouse_ID = " + Me.ID.ToString + " AND (EXISTS (SELECT SalesDocumentItem_ID FROM terpSalesDocumentsItems WHERE SalesDocumentItem_Warehouse_ID = Warehouse_ID) OR EXISTS (SELECT PurchaseDocument_ID FROM terpPurchaseDocuments WHERE PurchaseDocument_Warehouse_ID = Warehouse_ID) OR EXISTS (SELECT ProductVariant_ID FROM terpProductsVariants WHERE ProductVariant_Warehouse_ID = Warehouse_ID))")
        If CBool(Me.GetSQLValue(sqlText)) Then
          Throw New BW2CancelledException("NoWarehousePlaceChangement", Nothing)
        End If
      End If
    End Sub

    <CallableAction(CallableActionMode.None)>
    Public Sub DeactivateWarehouse()
      ' The active flag is cleared and saved only when no usage is found; otherwise a cancellation
      ' is thrown and nothing changes.
      If Me.CanDeactivateWarehouse() Then
        Me.Properties("Warehouse_Active").Value = False
        Me.Save()
      Else
        Throw New BW2CancelledException("DeactivateWarehouseError", Nothing)
      End If
    End Sub

    <CallableAction(CallableActionMode.None)>
    Public Sub ActivateWarehouse()
      Me.Properties("Warehouse_Active").Value = True
      Me.Save()
    End Sub


    ''' <summary>
    ''' Returns True only when the usage count is 0.
    ''' </summary>
    Private Function CanDeactivateWarehouse() As Boolean
      ' UNION ALL adds up rows from six sources, so any single match makes the count nonzero. It
      ' counts stock items in available or control status, and sales or purchase items not deleted
      ' or closed whose quantity differs from the delivered quantity, with the warehouse on either
      ' header or item. It also counts demand items neither deleted nor ordered, and
      ' product-variant and shop warehouse assignments.
      Dim sqlText As String = String.Format("
SELECT COUNT(*)
FROM (
SELECT 
    WarehousePlaceItem_Warehouse_ID
FROM 
    terpWarehousesPlacesItems
WHERE 
    WarehousePlaceItem_Warehouse_ID = {0} AND WarehousePlaceItem_Status_Dimension_ID IN ({1}, {2})

UNION ALL

SELECT 
    SalesDocument_Warehouse_ID
FROM 
    terpSalesDocuments
    JOIN terpSalesDocumentsItems ON SalesDocument_ID = SalesDocumentItem_SalesDocument_ID
WHERE 
    SalesDocument_Edit_Status_Dimension_ID NOT IN ({3}, {4})
    AND (SalesDocument_Warehouse_ID = {5} OR SalesDocumentItem_Warehouse_ID = {6})
    AND SalesDocumentItem_Quantity <> SalesDocumentItem_Delivered_Quantity

UNION ALL

SELECT
    PurchaseDocument_Warehouse_ID
FROM 
    terpPurchaseDocuments
    JOIN terpPurchaseDocumentsItems ON PurchaseDocument_ID = PurchaseDocumentItem_PurchaseDocument_ID
WHERE 
    PurchaseDocument_Edit_Status_Dimension_ID NOT IN ({7}, {8})
    AND (PurchaseDocument_Warehouse_ID = {9} OR PurchaseDocumentItem_Warehouse_ID = {10})
    AND PurchaseDocumentItem_Quantity <> PurchaseDocumentItem_Delivered_Quantity

UNION ALL

SELECT
    ProductVariantDemandItem_Warehouse_ID
FROM 
    terpProductsVariantsDemandsItems
WHERE 
    ProductVariantDemandItem_Warehouse_ID = {11} AND ProductVariantDemandItem_Status_Dimension_ID NOT IN ({12}, {13})

UNION ALL

SELECT
    ProductVariantWarehouse_ID
FROM
    twofProductsVariantsWarehouses
WHERE
    ProductVariantWarehouse_Warehouse_ID = {14}

UNION ALL

SELECT
    ShopWarehouse_ID
FROM
    terpShopWarehouses
WHERE
    ShopWarehouse_Warehouse_ID = {15}
	) warehouseUsageCount",
      Me.ID,
      Nortavex.Business.Constants.Warehouse.Dimensions.WarehouseItemStatusAvailable.Id,
      Nortavex.Business.Constants.Warehouse.Dimensions.WarehouseItemStatusControl.Id,
      Nortavex.Business.Constants.Sales.Dimensions.EditStatusDeleted.Id,
      Nortavex.Business.Constants.Sales.Dimensions.EditStatusClosed.Id,
      Me.ID,
      Me.ID,
      Nortavex.Business.Constants.Purchase.Dimensions.EditStatusDeleted.Id,
      Nortavex.Business.Constants.Purchase.Dimensions.EditStatusClosed.Id,
      Me.ID,
      Me.ID,
      Me.ID,
      Nortavex.Business.Constants.Warehouse.Dimensions.DemandStatusDeleted.Id,
      Nortavex.Business.Constants.Warehouse.Dimensions.DemandStatusOrdered.Id,
      Me.ID,
      Me.ID
     )
      If CLng(Me.Portal.GetSQLValue(sqlText)) = 0 Then
        Return True
      Else
        Return False
      End If
    End Function

  End Class

End Namespace
