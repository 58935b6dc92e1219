/*
 * Reads reorder-point settings, on-hand stock and forecasted stock movements from the database
 * through the portal, and writes new demand items. Each load method fills an SQL template with
 * string.Format, inserting constant ids and the filter's AND fragments, runs it with GetTable and
 * maps each row to a small object. Forecast changes come from a single UNION ALL over purchase
 * orders, demand items, sales orders, delivery notes and assembly orders. ParseWarehouseChange
 * negates quantities from the document kinds in NegativeWarehouseBalanceDocumentBoid, so summing
 * all changes gives the net movement. CreateDemandItem stores a new demand in a status that the
 * forecast query counts.
 */
using System.Linq;
using Nortavex.BW2Client.Extensions;

namespace Nortavex.Business.Warehouse.Planning
{
    public class WarehouseRepository : IWarehouseRepository
    {
        /// <summary>
        /// Rows whose Document_BOID is in this set are negated by ParseWarehouseChange: a delivery
        /// note row of 4 becomes -4, while a purchase order row of 4 stays +4.
        /// </summary>
        protected static readonly System.Collections.Generic.HashSet<long> NegativeWarehouseBalanceDocumentBoid = new System.Collections.Generic.HashSet<long>
        {
            Constants.Sales.Objects.Order.Id,
            Constants.Sales.Objects.DeliveryNote.Id,
            Constants.Sales.Objects.SupportRequestDeliveryNote.Id,
            Constants.Products.Objects.AssemblyOrderLine.Id,
        };

        protected OblaTec.BW2Browser.Portal Portal { get; }

        public WarehouseRepository(OblaTec.BW2Browser.Portal portal)
        {
            this.Portal = portal;
        }

        /// <summary>
        /// Selects order-point dispositions for purchasable, active products whose variants require
        /// disposition; a variant whose id equals its product id passes even when it is inactive.
        /// The query reads no warehouse column.
        /// </summary>
        public System.Collections.Generic.IEnumerable<ReorderPointParameters> LoadReorderPointParameters()
        {
            const string SqlTemplate = @"SELECT ProductVariantDisposition_ID
, ProductVariantDisposition_Product_ID
, ProductVariantDisposition_ProductVariant_ID
, ProductVariantDisposition_Company_ID
, ProductVariantDisposition_CompanySite_ID
, ProductVariantDisposition_OrderPoint
, ProductVariantDisposition_OrderQuantity
, ProductVariantDisposition_OrderQuantityMin
FROM terpProductsVariants
JOIN terpProductsVariantsDispositions ON ProductVariantDisposition_ProductVariant_ID = ProductVariant_ID
JOIN terpProducts ON ProductVariantDisposition_Product_ID = Product_ID
WHERE ProductVariant_PartPurchase = 1
AND (ProductVariant_ID = Product_ID OR ProductVariant_Active = 1)
AND Product_Active = 1
AND ProductVariant_RequiresDisposition = 1 
AND ProductVariantDisposition_Method_Dimension_ID= {0}";

            var sqlStatement = string.Format(SqlTemplate, Constants.Warehouse.Dimensions.ProductDispositionMethodOrderPoint.Id);

            // ToList runs the query once, at call time, and returns a list that can be enumerated
            // repeatedly without going back to the database.
            return this.Portal.GetTable(sqlStatement)
                .GetTableRows()
                .Select(r => this.ParseReorderPointParameters(r))
                .ToList();
        }

        /// <summary>
        /// Returns each open stock movement in the filter's scope as a signed change. All six UNION
        /// ALL branches emit the same nine aliased columns, and both the union and
        /// ParseWarehouseChange depend on those aliases.
        /// </summary>
        public System.Collections.Generic.IEnumerable<WarehouseQuantityChange> LoadForecastedQuantityChanges(RepositoryFilter filter)
        {
            // Open quantity per branch: purchase and sales items use ordered minus delivered,
            // demand items their full quantity, and assembly lines per-unit quantity times
            // assembly quantity minus reserved (2 per unit, 5 units and 3 reserved give 7).
            // Assembly headers use the quantity to build. Date falls back to the document date
            // when the item date is null.
            const string SqlTemplate = @"SELECT PurchaseDocument_ID AS Document_ID
, PurchaseDocument_BOID AS Document_BOID
, COALESCE(PurchaseDocumentItem_DeliveryDate, PurchaseDocument_Date) AS Date
, PurchaseDocument_Company_ID AS Company_ID
, PurchaseDocument_CompanySite_ID AS CompanySite_ID
, PurchaseDocument_Warehouse_ID AS Warehouse_ID
, PurchaseDocumentItem_Product_ID AS Product_ID
, PurchaseDocumentItem_ProductVariant_ID AS ProductVariant_ID
, PurchaseDocumentItem_Quantity - PurchaseDocumentItem_Delivered_Quantity AS Quantity
FROM terpPurchaseDocuments
JOIN terpPurchaseDocumentsItems ON PurchaseDocument_ID = PurchaseDocumentItem_PurchaseDocument_ID 
WHERE PurchaseDocument_BOID IN ({0})
{1}
{2}
{3}
{4}
AND PurchaseDocument_Edit_Status_Dimension_ID = {5}
AND PurchaseDocumentItem_RequiresDelivery = 1

UNION ALL

SELECT ProductVariantDemandItem_ID AS Document_ID
, ProductVariantDemandItem_BOID AS Document_BOID
, ProductVariantDemandItem_DateDue AS Date
, ProductVariantDemandItem_Company_ID AS Company_ID
, ProductVariantDemandItem_CompanySite_ID AS CompanySite_ID
, ProductVariantDemandItem_Warehouse_ID AS Warehouse_ID
, ProductVariantDemandItem_Product_ID AS Product_ID
, ProductVariantDemandItem_ProductVariant_ID AS ProductVariant_ID
, ProductVariantDemandItem_Quantity AS Quantity
FROM terpProductsVariantsDemandsItems
WHERE ProductVariantDemandItem_BOID = {6}
{7}
{8}
{9}
{10}
AND ProductVariantDemandItem_Status_Dimension_ID IN (
{11}
, {12})

UNION ALL

SELECT SalesDocument_ID AS Document_ID
, SalesDocument_BOID AS Document_BOID
, COALESCE(SalesDocumentItem_TargetDeliveryDate, SalesDocument_Date) AS Date
, SalesDocument_Company_ID AS Company_ID
, SalesDocument_CompanySite_ID AS CompanySite_ID
, SalesDocumentItem_Warehouse_ID AS Warehouse_ID
, SalesDocumentItem_Product_ID AS Product_ID
, SalesDocumentItem_ProductVariant_ID AS ProductVariant_ID
, SalesDocumentItem_Quantity - SalesDocumentItem_Delivered_Quantity AS Quantity
FROM terpSalesDocuments
JOIN terpSalesDocumentsItems ON SalesDocument_ID=SalesDocumentItem_SalesDocument_ID
WHERE SalesDocument_BOID IN ({13})
{14}
{15}
{16}
{17}
AND SalesDocument_Edit_Status_Dimension_ID = {18}
AND SalesDocumentItem_RequiresDelivery = 1

UNION ALL

SELECT SalesDocument_ID AS Document_ID
, SalesDocument_BOID AS Document_BOID
, COALESCE(SalesDocumentItem_TargetDeliveryDate, SalesDocument_Date) AS Date
, SalesDocument_Company_ID AS Company_ID
, SalesDocument_CompanySite_ID AS CompanySite_ID
, SalesDocumentItem_Warehouse_ID AS Warehouse_ID
, SalesDocumentItem_Product_ID AS Product_ID
, SalesDocumentItem_ProductVariant_ID AS ProductVariant_ID
, SalesDocumentItem_Quantity - SalesDocumentItem_Delivered_Quantity AS Quantity
FROM terpSalesDocuments
JOIN terpSalesDocumentsItems ON SalesDocument_ID=SalesDocumentItem_SalesDocument_ID
WHERE SalesDocument_BOID IN ({19}
, {20})
{21}
{22}
{23}
{24}
AND SalesDocument_Edit_Status_Dimension_ID IN (
{25}
, {26}
, {27})
AND SalesDocumentItem_RequiresDelivery = 1

UNION ALL

SELECT AssemblingDocumentItem_ID AS Document_ID
, AssemblingDocumentItem_BOID AS Document_BOID
, COALESCE(AssemblingDocument_DateDue, AssemblingDocument_Date) AS Date
, AssemblingDocument_Company_ID AS Company_ID
, AssemblingDocument_CompanySite_ID AS CompanySite_ID
, AssemblingDocumentItem_Warehouse_ID AS Warehouse_ID
, AssemblingDocumentItem_Product_ID AS Product_ID
, AssemblingDocumentItem_ProductVariant_ID AS ProductVariant_ID
, AssemblingDocumentItem_Quantity * AssemblingDocument_Quantity - AssemblingDocumentItem_Reserved_Quantity AS Quantity
FROM twofAssemblingDocuments
JOIN twofAssemblingDocumentsItems ON AssemblingDocumentItem_AssemblingDocument_ID = AssemblingDocument_ID
WHERE AssemblingDocument_Status_Dimension_ID = {28}
{29}
{30}
{31}
{32}

UNION ALL

SELECT AssemblingDocument_ID AS Document_ID
, AssemblingDocument_BOID AS Document_BOID
, COALESCE(AssemblingDocument_DateDue, AssemblingDocument_Date) AS Date
, AssemblingDocument_Company_ID AS Company_ID
, AssemblingDocument_CompanySite_ID AS CompanySite_ID
, AssemblingDocument_Warehouse_ID AS Warehouse_ID
, AssemblingDocument_BillOfMaterial_Product_ID AS Product_ID
, AssemblingDocument_BillOfMaterial_ProductVariant_ID AS ProductVariant_ID
, AssemblingDocument_Quantity AS Quantity
FROM twofAssemblingDocuments
WHERE AssemblingDocument_Status_Dimension_ID = {33}
{34}
{35}
{36}
{37}";

            // Arguments are positional: {0}-{5} fill the purchase branch, {6}-{12} the demand
            // branch, {13}-{18} released sales orders, {19}-{27} delivery notes in released,
            // delivering or shipping status, {28}-{32} assembly lines and {33}-{37} assembly
            // headers. Inserting or moving one argument shifts every later branch. The sales
            // branches filter the warehouse on the item column, not the document column.
            var sqlStatement = string.Format(
                SqlTemplate,
                string.Join(",", Constants.Purchase.Groups.Orders.MemberIds),
                filter.GetProductVariantSqlCondition("PurchaseDocumentItem_ProductVariant_ID"),
                filter.GetCompanySqlCondition("PurchaseDocument_Company_ID"),
                filter.GetCompanySiteSqlCondition("PurchaseDocument_CompanySite_ID"),
                filter.GetWarehouseSqlCondition("PurchaseDocument_Warehouse_ID"),
                Constants.Purchase.Dimensions.EditStatusReleased.Id,
                Constants.Warehouse.Objects.Demand.Id,
                filter.GetProductVariantSqlCondition("ProductVariantDemandItem_ProductVariant_ID"),
                filter.GetCompanySqlCondition("ProductVariantDemandItem_Company_ID"),
                filter.GetCompanySiteSqlCondition("ProductVariantDemandItem_CompanySite_ID"),
                filter.GetWarehouseSqlCondition("ProductVariantDemandItem_Warehouse_ID"),
                Constants.Warehouse.Dimensions.DemandStatusInProcess.Id,
                Constants.Warehouse.Dimensions.DemandStatusReleased.Id,
                string.Join(",", Constants.Sales.Groups.Orders.MemberIds),
                filter.GetProductVariantSqlCondition("SalesDocumentItem_ProductVariant_ID"),
                filter.GetCompanySqlCondition("SalesDocument_Company_ID"),
                filter.GetCompanySiteSqlCondition("SalesDocument_CompanySite_ID"),
                filter.GetWarehouseSqlCondition("SalesDocumentItem_Warehouse_ID"),
                Constants.Sales.Dimensions.EditStatusReleased.Id,
                string.Join(",", Constants.Sales.Groups.DeliveryNotes.MemberIds),
                Constants.Sales.Objects.SupportRequestDeliveryNote.Id,
                filter.GetProductVariantSqlCondition("SalesDocumentItem_ProductVariant_ID"),
                filter.GetCompanySqlCondition("SalesDocument_Company_ID"),
                filter.GetCompanySiteSqlCondition("SalesDocument_CompanySite_ID"),
                filter.GetWarehouseSqlCondition("SalesDocumentItem_Warehouse_ID"),
                Constants.Sales.Dimensions.EditStatusReleased.Id,
                Constants.Sales.Dimensions.EditStatusDelivering.Id,
                Constants.Sales.Dimensions.EditStatusShipping.Id,
                Constants.Products.Dimensions.AssemblyOrderStatusPacking.Id,
                filter.GetProductVariantSqlCondition("AssemblingDocumentItem_ProductVariant_ID"),
                filter.GetCompanySqlCondition("AssemblingDocument_Company_ID"),
                filter.GetCompanySiteSqlCondition("AssemblingDocument_CompanySite_ID"),
                filter.GetWarehouseSqlCondition("AssemblingDocumentItem_Warehouse_ID"),
                Constants.Products.Dimensions.AssemblyOrderStatusPacking.Id,
                filter.GetProductVariantSqlCondition("AssemblingDocument_BillOfMaterial_ProductVariant_ID"),
                filter.GetCompanySqlCondition("AssemblingDocument_Company_ID"),
                filter.GetCompanySiteSqlCondition("AssemblingDocument_CompanySite_ID"),
                filter.GetWarehouseSqlCondition("AssemblingDocument_Warehouse_ID"));

            // Materialised immediately, as in LoadReorderPointParameters.
            return this.Portal.GetTable(sqlStatement)
                .GetTableRows()
                .Select(r => this.ParseWarehouseChange(r))
                .ToList();
        }

        protected ReorderPointParameters ParseReorderPointParameters(Nortavex.BW2Client.Extensions.ITableRow r)
        {
            // Only the eight selected columns are mapped, so WarehouseId keeps its default 0. That
            // value later means no warehouse condition in the filter and no warehouse on created
            // demand items.
            return new ReorderPointParameters
            {
                Id = System.Convert.ToInt64(r["ProductVariantDisposition_ID"]),
                ProductId = System.Convert.ToInt64(r["ProductVariantDisposition_Product_ID"]),
                ProductVariantId = System.Convert.ToInt64(r["ProductVariantDisposition_ProductVariant_ID"]),
                CompanyId = System.Convert.ToInt64(r["ProductVariantDisposition_Company_ID"]),
                CompanySiteId = System.Convert.ToInt64(r["ProductVariantDisposition_CompanySite_ID"]),
                ReorderPoint = System.Convert.ToDecimal(r["ProductVariantDisposition_OrderPoint"]),
                OrderQuantity = System.Convert.ToDecimal(r["ProductVariantDisposition_OrderQuantity"]),
                OrderQuantityMin = System.Convert.ToDecimal(r["ProductVariantDisposition_OrderQuantityMin"]),
            };
        }

        protected WarehouseQuantityChange ParseWarehouseChange(Nortavex.BW2Client.Extensions.ITableRow r)
        {
            // The unique id pairs Document_ID with Document_BOID, and the verbose trace in
            // ReorderPointCalculation groups changes by that Boid.
            var documentUniqueId = new Nortavex.ObjectModel.ItemUniqueId(
                System.Convert.ToInt64(r["Document_ID"]),
                System.Convert.ToInt64(r["Document_BOID"]));

            // The union uses the same column aliases as LoadQuantities, so one row parser serves
            // both; the sign is adjusted afterwards on the parsed object.
            var warehouseQuantity = this.ParseWarehouseQuantity(r);

            if (NegativeWarehouseBalanceDocumentBoid.Contains(documentUniqueId.Boid))
            {
                warehouseQuantity.Quantity = -warehouseQuantity.Quantity;
            }

            return new WarehouseQuantityChange
            {
                SourceDocumentUniqueId = documentUniqueId,
                Date = System.Convert.ToDateTime(r["Date"]),
                WarehouseQuantity = warehouseQuantity
            };
        }

        /// <summary>
        /// Loads on-hand stock for items in the warehouse-items group with available or control
        /// status, as one summed row per product, variant, company, site and warehouse. COALESCE
        /// turns a null total into 0. Callers add the rows up again, so rows of 3 and 5 in two
        /// warehouses give 8.
        /// </summary>
        public System.Collections.Generic.IEnumerable<WarehouseQuantity> LoadQuantities(RepositoryFilter filter)
        {
            const string SqlTemplate = @"SELECT WarehousePlaceItem_Product_ID AS Product_ID
, WarehousePlaceItem_ProductVariant_ID AS ProductVariant_ID
, WarehousePlaceItem_Company_ID AS Company_ID
, WarehousePlaceItem_CompanySite_ID AS CompanySite_ID
, WarehousePlaceItem_Warehouse_ID AS Warehouse_ID
, COALESCE(SUM(WarehousePlaceItem_Quantity), 0) AS Quantity
FROM terpWarehousesPlacesItems
WHERE WarehousePlaceItem_BOID IN ({0})
AND WarehousePlaceItem_Status_Dimension_ID IN (
{1}
, {2})
{3}
{4}
{5}
{6}
GROUP BY WarehousePlaceItem_Product_ID
, WarehousePlaceItem_ProductVariant_ID
, WarehousePlaceItem_Company_ID
, WarehousePlaceItem_CompanySite_ID
, WarehousePlaceItem_Warehouse_ID";

            // The argument order must match {0}-{6}: group ids, the two statuses, then the
            // variant, company, site and warehouse fragments.
            var sqlStatement = string.Format(
                SqlTemplate,
                string.Join(",", Constants.Warehouse.Groups.WarehouseItems.MemberIds),
                Constants.Warehouse.Dimensions.WarehouseItemStatusAvailable.Id,
                Constants.Warehouse.Dimensions.WarehouseItemStatusControl.Id,
                filter.GetProductVariantSqlCondition("WarehousePlaceItem_ProductVariant_ID"),
                filter.GetCompanySqlCondition("WarehousePlaceItem_Company_ID"),
                filter.GetCompanySiteSqlCondition("WarehousePlaceItem_CompanySite_ID"),
                filter.GetWarehouseSqlCondition("WarehousePlaceItem_Warehouse_ID"));

            return this.Portal.GetTable(sqlStatement)
                .GetTableRows()
                .Select(r => this.ParseWarehouseQuantity(r))
                .ToList();
        }

        protected WarehouseQuantity ParseWarehouseQuantity(Nortavex.BW2Client.Extensions.ITableRow r)
        {
            return new WarehouseQuantity
            {
                ProductId = System.Convert.ToInt64(r["Product_ID"]),
                ProductVariantId = System.Convert.ToInt64(r["ProductVariant_ID"]),
                CompanyId = System.Convert.ToInt64(r["Company_ID"]),
                CompanySiteId = System.Convert.ToInt64(r["CompanySite_ID"]),
                WarehouseId = System.Convert.ToInt64(r["Warehouse_ID"]),
                Quantity = System.Convert.ToDecimal(r["Quantity"]),
            };
        }

        /// <summary>
        /// Creates and saves a demand item for the parameters' company, site, product and variant,
        /// booked to the current user with in-process status and order-point type, and returns its
        /// unique id. The forecast query includes demand items in this status, so the next
        /// calculation counts this quantity as part of the forecast.
        /// </summary>
        public Nortavex.ObjectModel.ItemUniqueId CreateDemandItem(ReorderPointParameters reorderPointParameters, decimal quantity)
        {
            var demandItem = this.Portal.CreateItem(Constants.Warehouse.Objects.Demand.Guid, true);

            demandItem.Properties["ProductVariantDemandItem_Company_ID"].ManagedValue = reorderPointParameters.CompanyId;
            demandItem.Properties["ProductVariantDemandItem_CompanySite_ID"].ManagedValue = reorderPointParameters.CompanySiteId;

            demandItem.Properties["ProductVariantDemandItem_Product_ID"].ManagedValue = reorderPointParameters.ProductId;
            demandItem.Properties["ProductVariantDemandItem_ProductVariant_ID"].ManagedValue = reorderPointParameters.ProductVariantId;

            // The warehouse is left unset for WarehouseId 0, matching the filter, which reads 0 as
            // any warehouse.
            if (reorderPointParameters.WarehouseId != 0)
            {
                demandItem.Properties["ProductVariantDemandItem_Warehouse_ID"].ManagedValue = reorderPointParameters.WarehouseId;
            }

            demandItem.Properties["ProductVariantDemandItem_Quantity"].ManagedValue = quantity;
            demandItem.Properties["ProductVariantDemandItem_Personnel_ID"].ManagedValue = this.Portal.User.ID;
            demandItem.Properties["ProductVariantDemandItem_Status_Dimension_ID"].ManagedValue = Constants.Warehouse.Dimensions.DemandStatusInProcess.Id;
            demandItem.Properties["ProductVariantDemandItem_Type_Dimension_ID"].ManagedValue = Constants.Warehouse.Dimensions.DemandTypeOrderPoint.Id;

            demandItem.SaveAndClose();

            return demandItem.UniqueId;
        }
    }
}
