/*
 * Gathers what the support request generator needs from a sales document. Header values come from
 * the document opened read-only. For each selected line, one SQL query reads a delivery flag and
 * three candidate warehouses. Every candidate is limited to warehouses of the document's company
 * and company site that pass the company permission template. The document is closed again whether
 * or not loading succeeds.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Nortavex.BW2Client.Extensions;

namespace Nortavex.Business.Sales.SupportRequestConversion
{
    public class SupportRequestSourceDocumentLoader : ISupportRequestSourceDocumentLoader
    {
        private readonly OblaTec.BW2Browser.Portal portal;

        public SupportRequestSourceDocumentLoader(OblaTec.BW2Browser.Portal portal)
        {
            this.portal = portal;
        }

        public SupportRequestSourceDocumentData Load(long salesDocumentId, IEnumerable<long> salesDocumentItemIds)
        {
            if (salesDocumentId == default(long))
            {
                throw new ArgumentException("salesDocumentId");
            }

            // Both checks run before the document is opened, so invalid input leaves nothing open.
            // A null or empty line list raises the localizable error.
            if (salesDocumentItemIds == null || !salesDocumentItemIds.Any())
            {
                throw new LocalizableException("GenerateSupportRequest_NoProductItems", "Support request cannot be generated for a sales document without product lines");
            }

            SupportRequestSourceDocumentData ret = new SupportRequestSourceDocumentData();

            OblaTec.BW2Browser.BusinessObjects.BusinessItem sourceDocument = null;

            try
            {
                sourceDocument = portal.OpenItem(salesDocumentId, OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle.OpenReadOnly);

                // The company id only feeds the warehouse filter in the query below; it is not
                // stored in the result.
                long companyId = sourceDocument.Properties["SalesDocument_Company_ID"].ValueAsInt64;

                ret.CompanySiteId = sourceDocument.Properties["SalesDocument_CompanySite_ID"].ValueAsInt64;
                ret.Subject = sourceDocument.Properties["SalesDocument_Subject"].ValueAsString;
                ret.Number = sourceDocument.Properties["SalesDocument_Number"].ValueAsInt64;
                ret.BusinessObjectName = portal.Cache.GetItemTextMedium(sourceDocument.Properties["SalesDocument_BOID"].ValueAsInt64);

                // Doubled braces keep [{SQLTemplate...}] literal in the interpolated string so
                // ReplaceSQL can expand it. RequiresDelivery is 1 only for a warehouse-managed
                // variant on a line flagged for delivery. The supplier warehouse comes from the
                // main supplier row with the lowest ProductVariantAccount_ID. A line's own
                // warehouse is returned only if it is an allowed one.
                string query = $@"WITH tAllowedWarehouses AS (
SELECT Warehouse_ID
FROM terpWarehouses
WHERE Warehouse_Company_ID = {companyId} AND Warehouse_CompanySite_ID = {ret.CompanySiteId}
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
WHERE SalesDocumentItem_ID IN ({string.Join(",", salesDocumentItemIds)})";

                query = sourceDocument.ReplaceSQL(query, false);

                // Creates one item per returned row, mapping the delivery flag and the three
                // candidates that CalculateWarehouseId intersects. The query has no ORDER BY, so
                // row order is not tied to salesDocumentItemIds.
                ret.Items = portal.GetTable(query).GetTableRows().Select(r => new SupportRequestSourceDocumentItemData()
                {
                    RequiresDelivery = r.AsBoolean("RequiresDelivery"),
                    ItemWarehouseId = r.AsInt64("SalesDocumentItem_Warehouse_ID"),
                    SupplierDefaultWarehouseId = r.AsInt64("ProductVariantAccount_Warehouse_ID"),
                    ProductVariantDefaultWarehouseId = r.AsInt64("ProductVariantWarehouse_Warehouse_ID")
                }).ToList();
            }
            finally
            {
                OblaTec.BW2Browser.BusinessObjects.BusinessItem.CloseItemIfOpen(sourceDocument);
            }

            return ret;
        }
    }
}
