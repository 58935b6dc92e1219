/*
 * Save rules for a storage place in a warehouse. When the code or name changes, the save is
 * refused if a place with the same code and name already exists in the same warehouse.
 * Deactivating a place runs one query for its items that either have available status or are
 * linked to a sales or purchase document not in an allowed status. If any are found, a localized
 * exception lists a capped set of document numbers and product names. The status ID lists feed
 * both the SQL text and the in-memory check in GetBlockingInfo.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using OblaTec.BusinessSuite;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Global;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;
using Nortavex.BW2Client.Extensions;

namespace Nortavex.Business.ERP.Warehouse
{
    public class WarehousePlace : BusinessSuiteBase
    {
        /// <summary>
        /// Sales edit statuses that do not block deactivation, used both in the SQL filter and in
        /// GetBlockingInfo.
        /// </summary>
        private readonly IEnumerable<long> allowedSalesDocumentStatusIds = new List<long>()
        {
            Constants.Sales.Dimensions.EditStatusClosed.Id,
            Constants.Sales.Dimensions.EditStatusDeleted.Id,
            Constants.Sales.Dimensions.EditStatusManuallyClosed.Id
        };

        private readonly IEnumerable<long> allowedPurchaseDocumentStatusIds = new List<long>()
        {
            Constants.Purchase.Dimensions.EditStatusClosed.Id,
            Constants.Purchase.Dimensions.EditStatusDeleted.Id,
            Constants.Purchase.Dimensions.EditStatusManuallyClosed.Id
        };

        /// <summary>
        /// An item in this status blocks deactivation on its own, even with no open document
        /// linked.
        /// </summary>
        private readonly IEnumerable<long> forbiddenWarehousePlaceItemStatusIds = new List<long>()
        {
            Constants.Warehouse.Dimensions.WarehouseItemStatusAvailable.Id
        };

        /// <summary>
        /// Caps how many document numbers and product names go into the message; documentCount
        /// itself keeps counting past this.
        /// </summary>
        private const int MaxBlockingDocumentsToLoad = 20;

        protected override void OnBeforeSave(ref bool Cancel)
        {
            base.OnBeforeSave(ref Cancel);

            if (this.Properties["WarehousePlace_Code"].HasChanged
                || this.Properties["WarehousePlace_Name"].HasChanged)
            {
                var sql = $@"SELECT WarehousePlace_ID
FROM terpWarehousesPlaces
WHERE WarehousePlace_Code = {BW2GlobalModule.CDBStr(Properties["WarehousePlace_Code"].ValueAsString)}
AND WarehousePlace_Name = {BW2GlobalModule.CDBStr(Properties["WarehousePlace_Name"].ValueAsString)}
AND WarehousePlace_Warehouse_ID = {this.Properties["WarehousePlace_Warehouse_ID"].ValueAsInt64}";
                // The first column of any match is a place ID, so a nonzero value means the code
                // and name pair is already taken in this warehouse.
                if (Convert.ToInt64(this.GetSQLValue(sql)) != 0)
                    throw new BW2CancelledException("WarehousePlaceAlreadyExists");
            }

            // Runs only when this save switches the place from active to inactive.
            if (this.Properties["WarehousePlace_Active"].HasChanged
                && !this.Properties["WarehousePlace_Active"].ValueAsBoolean)
            {
                this.AssertWarehousePlaceCanBeDeactivated();
            }
        }

        private void AssertWarehousePlaceCanBeDeactivated()
        {
            // Each place item is joined to document items through several link columns, so one
            // item can give several rows, one per linked document item. Under SQL null rules, NOT
            // … IN on a null status is not true, so rows with no joined document match only
            // through the item-status condition.
            var sql =
                $@"SELECT SalesDocument_Number, PurchaseDocument_Number, WarehousePlaceItem_ProductVariant_ID, SalesDocument_Edit_Status_Dimension_ID, PurchaseDocument_Edit_Status_Dimension_ID, WarehousePlaceItem_Status_Dimension_ID
FROM 
  terpWarehousesPlacesItems  
  LEFT JOIN terpPurchaseDocumentsItems ON WarehousePlaceItem_Order_PurchaseDocumentItem_ID = PurchaseDocumentItem_ID 
	OR WarehousePlaceItem_Invoice_PurchaseDocumentItem_ID = PurchaseDocumentItem_ID
	OR WarehousePlaceItem_Arrival_PurchaseDocumentItem_ID = PurchaseDocumentItem_ID
  LEFT JOIN terpPurchaseDocuments ON PurchaseDocumentItem_PurchaseDocument_ID = PurchaseDocument_ID     
  LEFT JOIN terpSalesDocumentsItems ON WarehousePlaceItem_DeliveryNote_SalesDocumentItem_ID = SalesDocumentItem_ID 
	OR WarehousePlaceItem_Order_SalesDocumentItem_ID = SalesDocumentItem_ID 
    OR WarehousePlaceItem_Invoice_SalesDocumentItem_ID = SalesDocumentItem_ID 
    OR WarehousePlaceItem_GoodsIssue_SalesDocumentItem_ID = SalesDocumentItem_ID 
  LEFT JOIN terpSalesDocuments ON SalesDocumentItem_SalesDocument_ID = SalesDocument_ID 
WHERE WarehousePlaceItem_WarehousePlace_ID = {this.ID}
AND (WarehousePlaceItem_Status_Dimension_ID IN ({string.Join(", ", this.forbiddenWarehousePlaceItemStatusIds)})
OR NOT SalesDocument_Edit_Status_Dimension_ID IN ({string.Join(", ", this.allowedSalesDocumentStatusIds)})
OR NOT PurchaseDocument_Edit_Status_Dimension_ID IN ({string.Join(", ", this.allowedPurchaseDocumentStatusIds)})
)";
            // if no documents use this storage space, pass the check
            var table = this.Portal.GetTableNoCacheUpdate(sql);
            if (table.RowCount == 0)
                return;

            var salesDocuments = new List<string>();
            var products = new HashSet<string>();
            var documentCount = 0;
            // collect 20 sales documents where the storage space is used and 20 product names
            // load the data and discard unnecessary duplicates in memory. Use ITableRows for faster access
            // to the table. This query can be slow for some data sets, so multiple DB read should be avoided
            foreach (var row in DataTableProviderHelper.GetTableRows(table))
            {
                // Each row is classified as a blocking sales document, a blocking purchase
                // document, or, failing both, a product with stock.
                var blockingInfo = this.GetBlockingInfo(row);
                if (!string.IsNullOrEmpty(blockingInfo.documentNumber))
                {
                    // it is a sales document with the storage space is in use
                    documentCount++;
                    // documentCount counts every blocking document row, including repeats from the
                    // joins. The list stops growing once the count reaches the cap.
                    if (documentCount < MaxBlockingDocumentsToLoad)
                        salesDocuments.Add(blockingInfo.documentNumber);
                }

                // the item with inventory can be assigned to a blocking sales/purchase document or for example
                // to a sales order which was opened for editing
                if (!string.IsNullOrEmpty(blockingInfo.productName) && products.Count < MaxBlockingDocumentsToLoad
                    && !products.Contains(blockingInfo.productName))
                {
                    // A HashSet keeps product names unique, and names are added only until the cap
                    // is reached.
                    products.Add(blockingInfo.productName);
                }
            }

            var exception = new LocalizableException("WarehousePlaceIsUsed",
                "This storage space can not be deactivated. It is used in [{number}] sales document(s) (i.e. in the documents [{documentNumbers}]) and/or it is assigned to the sales items [{productCodes}] as a storage space with available inventory.");
            // The message takes the full count but only the capped lists, so the count can be
            // larger than the number of documents listed.
            exception.LocalizableMessage.SetInt32("number", documentCount);
            exception.LocalizableMessage.SetString("documentNumbers", string.Join(", ", salesDocuments));
            exception.LocalizableMessage.SetString("productCodes", string.Join(", ", products));
            throw exception;
        }

        private (string documentNumber, string productName) GetBlockingInfo(ITableRow row)
        {
            // if SalesDocument_Edit_Status_Dimension_ID is 0, the LEFT JOIN SalesDocuments didn't find the row and I assume
            // it is a Sales Order and return it as a blocking row
            var statusId = Convert.ToInt64(row["SalesDocument_Edit_Status_Dimension_ID"]);
            // Sales documents are checked before purchase ones. A row with a blocking sales order
            // and a blocking purchase document is reported by the sales number only.
            if (statusId != 0 && !this.allowedSalesDocumentStatusIds.Contains(statusId))
                return (Convert.ToString(row["SalesDocument_Number"]), null);

            statusId = Convert.ToInt64(row["PurchaseDocument_Edit_Status_Dimension_ID"]);
            if (statusId != 0 && !this.allowedPurchaseDocumentStatusIds.Contains(statusId))
                return (Convert.ToString(row["PurchaseDocument_Number"]), null);

            // A row with neither blocking document is reported by the product variant's medium
            // text from the portal cache.
            return (null, this.Portal.Cache.GetItemTextMedium(Convert.ToInt64(row["WarehousePlaceItem_ProductVariant_ID"])));
        }
    }
}
