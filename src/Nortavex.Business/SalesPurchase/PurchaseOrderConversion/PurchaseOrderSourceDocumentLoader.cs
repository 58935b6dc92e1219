/*
 * Reads a sales document's header values and, with one SQL query, supplier and warehouse data for
 * each requested line. The document stays open while the header is read and the query is prepared,
 * because its ReplaceSQL processes the query text. The document is closed in finally. Each result
 * row becomes one item, and the header fields go on the returned data object.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.BW2Client.Extensions;
using System.Collections.Generic;
using System.Linq;

namespace Nortavex.Business.SalesPurchase.PurchaseOrderConversion
{
    public class PurchaseOrderSourceDocumentLoader : IPurchaseOrderSourceDocumentLoader
    {
        private readonly Portal portal;

        public PurchaseOrderSourceDocumentLoader(Portal portal)
        {
            this.portal = portal;
        }

        public PurchaseOrderSourceDocumentData Load(long salesDocumentId, IEnumerable<long> salesDocumentItemIds)
        {
            var result = new PurchaseOrderSourceDocumentData();

            BusinessItem sbi = null;
            try
            {
                sbi = portal.OpenItem(salesDocumentId);

                result.CompanyId = sbi.Properties["SalesDocument_Company_ID"].ValueAsInt64;
                result.CompanySiteId = sbi.Properties["SalesDocument_CompanySite_ID"].ValueAsInt64;
                result.ProjectId = sbi.Properties["SalesDocument_Project_ID"].ValueAsInt64;
                result.DeliveryAddressId = sbi.Properties["SalesDocument_AddressDeliveryNoteTo_Account_ID"].ValueAsInt64;
                result.DeliveryAddress = sbi.Properties["SalesDocument_AddressDeliveryNoteTo"].ValueAsString;

                // With no explicit delivery account, the document's own account becomes the
                // delivery account.
                if (result.DeliveryAddressId == 0)
                {
                    result.DeliveryAddressId = sbi.Properties["SalesDocument_Account_ID"].ValueAsInt64;
                }

                // The CTE limits warehouses to the document's company and site and to companies
                // passing the role template; the doubled braces survive string.Format as single
                // braces. RequiresDelivery is 1 only for warehouse-managed variants on lines that
                // need delivery. Supplier lookups take the main supplier record with the lowest
                // ProductVariantAccount_ID, and every warehouse column is restricted to allowed
                // warehouses.
                string sql = string.Format(@"WITH tAllowedWarehouses AS (
SELECT Warehouse_ID
FROM terpWarehouses
WHERE Warehouse_Company_ID = {0} AND Warehouse_CompanySite_ID = {1}
AND EXISTS (SELECT 1 FROM terpCompanies WHERE [{{SQLTemplate.Company.WhereAllowROLE(ROLE=Warehouses)}}]
AND Warehouse_Company_ID = Company_ID)
)
SELECT ProductVariant_ID
, CASE WHEN ProductVariant_WarehouseManaged = 1 AND SalesDocumentItem_RequiresDelivery = 1 THEN 1 ELSE 0 END AS RequiresDelivery
, (SELECT TOP 1 ProductVariantAccount_Account_ID FROM terpProductsVariantsAccounts WHERE ProductVariantAccount_ProductVariant_ID = SalesDocumentItem_ProductVariant_ID AND ProductVariantAccount_MainSupplier = 1 ORDER BY ProductVariantAccount_ID) AS ProductVariantAccount_Account_ID
, (SELECT TOP 1 ProductVariantAccount_Warehouse_ID FROM terpProductsVariantsAccounts JOIN tAllowedWarehouses ON ProductVariantAccount_Warehouse_ID = tAllowedWarehouses.Warehouse_ID WHERE ProductVariantAccount_ProductVariant_ID = SalesDocumentItem_ProductVariant_ID AND ProductVariantAccount_MainSupplier = 1 ORDER BY ProductVariantAccount_ID) AS ProductVariantAccount_Warehouse_ID
, (SELECT TOP 1 ProductVariantWarehouse_Warehouse_ID FROM twofProductsVariantsWarehouses JOIN tAllowedWarehouses ON ProductVariantWarehouse_Warehouse_ID = tAllowedWarehouses.Warehouse_ID WHERE ProductVariantWarehouse_ProductVariant_ID = SalesDocumentItem_ProductVariant_ID) AS ProductVariantWarehouse_Warehouse_ID
, (SELECT TOP 1 tAllowedWarehouses.Warehouse_ID FROM tAllowedWarehouses WHERE tAllowedWarehouses.Warehouse_ID = SalesDocumentItem_Warehouse_ID) AS SalesDocumentItem_Warehouse_ID
FROM terpSalesDocumentsItems
JOIN terpProductsVariants ON ProductVariant_ID = SalesDocumentItem_ProductVariant_ID
WHERE SalesDocumentItem_ID IN ({2})",
    result.CompanyId,
    result.CompanySiteId,
    string.Join(",", salesDocumentItemIds));
                // The template placeholder left after formatting is handed to the document's
                // ReplaceSQL before the query runs.
                sql = sbi.ReplaceSQL(sql, false);

                // The inner join drops lines with no matching variant, and with no ORDER BY the
                // database decides row order. That order decides which line CalculateWarehouseId
                // treats as first.
                result.Items = portal.GetTable(sql).GetTableRows()
                    .Select(r => new PurchaseOrderSourceDocumentItemData
                    {
                        RequiresDelivery = System.Convert.ToBoolean(r["RequiresDelivery"]),
                        SupplierId = System.Convert.ToInt64(r["ProductVariantAccount_Account_ID"]),
                        ItemWarehouseId = System.Convert.ToInt64(r["SalesDocumentItem_Warehouse_ID"]),
                        SupplierDefaultWarehouseId = System.Convert.ToInt64(r["ProductVariantAccount_Warehouse_ID"]),
                        ProductVariantDefaultWarehouseId = System.Convert.ToInt64(r["ProductVariantWarehouse_Warehouse_ID"])
                    })
                    .ToList();
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(sbi);
            }

            return result;
        }
    }
}
