/*
 * Checks whether a serial number may be given to a warehouse place item for a product variant and
 * an arrival date. One query looks for other place items of the same variant that carry the same
 * serial number and still hold it. The answer is false when such an item exists. The portal passed
 * to the constructor is the only state.
 */
using System;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Global;
using Microsoft.VisualBasic;
using Nortavex.Business.Erp.Warehouse;

namespace Nortavex.Business.ERP.Warehouse
{
    public class WarehouseSerialNumberService : IWarehouseSerialNumberService
    {
        private readonly Portal portal;

        public WarehouseSerialNumberService(Portal portal)
        {
            this.portal = portal;
        }

        public bool IsSerialNumberAvailableForWarehouse(
            long warehouseplaceItemId,
            long productVariantId,
            System.DateTime dateIn,
            string warehouseItemSerialNumber)
        {
            // Excluding warehouseplaceItemId lets an item be checked again without clashing with
            // itself. A match blocks in three cases: the item is available or in control; or it is
            // delivered or manually issued with a DateOut after dateIn, so both items would be in
            // stock at once; or it is delivered and its delivery note or invoice belongs to a
            // sales document that is not closed or manually closed. Example: an item delivered on
            // the 10th against a closed document blocks an arrival dated the 5th but not one dated
            // the 12th.
            var sql = $@"SELECT WarehousePlaceItem_ID
                         FROM terpWarehousesPlacesItems 
                         WHERE WarehousePlaceItem_SerialNumber = {BW2GlobalModule.CDBStr(warehouseItemSerialNumber)}
                         AND WarehousePlaceItem_ID <> {warehouseplaceItemId}
                         AND WarehousePlaceItem_ProductVariant_ID = {productVariantId}
                         AND (
                            WarehousePlaceItem_Status_Dimension_ID IN (
                            {Constants.Warehouse.Dimensions.WarehouseItemStatusAvailable.Id}
                            , {Constants.Warehouse.Dimensions.WarehouseItemStatusControl.Id})
                             OR (WarehousePlaceItem_Status_Dimension_ID IN (
                                 {Constants.Warehouse.Dimensions.WarehouseItemStatusDelivered.Id}
                                 , {Constants.Warehouse.Dimensions.WarehouseItemStatusManuallyIssued.Id})
                                 AND WarehousePlaceItem_DateOut > {BusinessProperty.GetTimeStamp(dateIn, DateFormat.GeneralDate)}
                            )
                             OR (WarehousePlaceItem_Status_Dimension_ID ={Constants.Warehouse.Dimensions.WarehouseItemStatusDelivered.Id}
                             AND (
                                 EXISTS (
                                     SELECT 1 
                                     FROM terpSalesDocumentsItems 
                                     JOIN terpSalesDocuments ON SalesDocument_ID = SalesDocumentItem_SalesDocument_ID And SalesDocumentItem_ID = WarehousePlaceItem_DeliveryNote_SalesDocumentItem_ID 
                                     WHERE NOT SalesDocument_Edit_Status_Dimension_ID IN ({Constants.Sales.Dimensions.EditStatusClosed.Id}, {Constants.Sales.Dimensions.EditStatusManuallyClosed.Id})
                                )
                                 OR 
                                 EXISTS (
                                     SELECT 1 
                                     FROM terpSalesDocumentsItems 
                                     JOIN terpSalesDocuments ON SalesDocument_ID = SalesDocumentItem_SalesDocument_ID And SalesDocumentItem_ID = WarehousePlaceItem_Invoice_SalesDocumentItem_ID 
                                     WHERE NOT SalesDocument_Edit_Status_Dimension_ID IN ({Constants.Sales.Dimensions.EditStatusClosed.Id}, {Constants.Sales.Dimensions.EditStatusManuallyClosed.Id})
                                )
                            ))
                        )";
            // A nonzero value is the ID of a place item that still holds this serial number, so
            // the number is not available.
            if (Convert.ToInt64(this.portal.GetSQLValue(sql)) != 0)
                return false;

            // pass otherwise
            return true;
        }
    }
}
