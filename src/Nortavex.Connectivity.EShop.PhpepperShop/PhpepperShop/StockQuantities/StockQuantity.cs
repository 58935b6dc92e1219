/*
 * Recomputes the stock quantities that a shop exports for its product variants.
 * CalculateStockQuantityChanges gets an IStockQuantityCalculator from the container and calls Init
 * with the shop. It then selects the export rows due for recalculation, calculates each one, and
 * writes all results back in a single database script. StockQuantityCalculator implements that
 * interface by summing per-warehouse disposition amounts over the warehouses linked to the shop.
 * If the shop has no warehouses, all of its stored quantities are cleared instead.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.Linq;
using System.Threading;
using OblaTec.BW2Browser;
using OblaTec.BusinessSuite.Warehouse;
using Nortavex.BW2Client;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls;
using Nortavex.Diagnostics;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Connectivity.EShop.PhpepperShop.StockQuantities
{
	public class CalculateStockQuantityChanges
	{
      private static readonly TraceSource ts = new TraceSource("Connectivity.EShop");

      private readonly Portal portal;
      private readonly long shopId;
      private readonly StockQuantityCalculationType calculationType;

      public CalculateStockQuantityChanges(Portal portal, long shopId, StockQuantityCalculationType calculationType)
      {
         this.portal = portal;
         this.shopId = shopId;
         this.calculationType = calculationType;
      }

      /// <summary>
      /// Results are collected in memory and written only after the loop, so cancelling at any
      /// point returns without updating any row. Progress is reported with a zero-based counter, so
      /// the first step reads product 0 from N.
      /// </summary>
      public void DoCalculate(CancellationToken cancellationToken, Action<ProgressEventArgs> progressChange)
      {
         var calculator = ContainerFactory.GetItem<IStockQuantityCalculator>();
         calculator.Init(shopId);

         if (!calculator.WarehouseIds.Any())
         {
            ts.Information0($"No warehouses are defined for shop {shopId}. Stock quantities are not calculated");
            ResetCalculatedQuantities();
            return;
         }

         var productVariantIds = LoadProductsForCalculation();
         ts.Information0($"Calculating warehouse stock changes. Found {productVariantIds.Count} products to be calculated.");

         // When no row is due, the method ends without touching the table.
         if (!productVariantIds.Any())
            return;

         var calculatedQuantities = new Dictionary<long, decimal>();
         for (int i = 0; i < productVariantIds.Count; i++)
         {
            var productVariant = productVariantIds[i];
            if (cancellationToken.IsCancellationRequested)
               return;

            var amountAvailable = calculator.Calculate(productVariant.productVariantId, calculationType);
            // A change is only logged. Every variant is written back whether it changed or not,
            // which also refreshes its calculation date.
            if (productVariant.stockQuantity != amountAvailable)
            {
               ts.Verbose0($"Stock quantity for [{portal.Cache.GetItemTextShort(productVariant.productVariantId)}] has been updated from {productVariant.stockQuantity:f2} to {amountAvailable:f4}."
                         + $" Previous calculation on {productVariant.lastCalculation:yyyy-MM-dd HH:mm:ss}.");
            }

            calculatedQuantities[productVariant.productVariantId] = amountAvailable;
            progressChange(new ProgressEventArgs(i, productVariantIds.Count, $"Calculating quantity for product {i} from {productVariantIds.Count}"));
         }

         UpdateCalculatedQuantities(calculatedQuantities);
      }

      /// <summary>
      /// Picks the shop's rows that were never calculated, were last calculated more than a day
      /// ago, or whose variant appears on a sales or purchase document item mutated since the last
      /// calculation.
      /// </summary>
      private IReadOnlyList<(long productVariantId, decimal stockQuantity, DateTime lastCalculation)> LoadProductsForCalculation()
      {
         string sql = $@"SELECT ProductShopWarehouseQuantityExport_ProductVariant_ID
, ProductShopWarehouseQuantityExport_CalculatedQuantity, ProductShopWarehouseQuantityExport_CalculationDate
FROM terpProductShopWarehouseQuantityExports
WHERE ProductShopWarehouseQuantityExport_Shop_ID = {shopId}
AND
(
  ProductShopWarehouseQuantityExport_CalculationDate IS NULL
  OR
  ProductShopWarehouseQuantityExport_CalculationDate < DATEADD(DAY, -1, GETDATE())
  OR
  EXISTS 
  (
    SELECT 1 FROM terpSalesDocumentsItems
	JOIN tbw2Items ON Item_ID = SalesDocumentItem_ID
	WHERE SalesDocumentItem_ProductVariant_ID = ProductShopWarehouseQuantityExport_ProductVariant_ID 
	AND Item_MutationDate > ProductShopWarehouseQuantityExport_CalculationDate
  )
  OR
  EXISTS 
  (
    SELECT 1 FROM terpPurchaseDocumentsItems
	JOIN tbw2Items ON Item_ID = PurchaseDocumentItem_ID
	WHERE PurchaseDocumentItem_ProductVariant_ID = ProductShopWarehouseQuantityExport_ProductVariant_ID
	AND Item_MutationDate > ProductShopWarehouseQuantityExport_CalculationDate
  )
)";
         // Each row becomes a tuple of variant id, stored quantity and last calculation date.
         return portal.GetTable(sql).GetTableRows()
            .Select(r => (productVariantId: Convert.ToInt64(r["ProductShopWarehouseQuantityExport_ProductVariant_ID"]),
                                   stockQuantity: Convert.ToDecimal(r["ProductShopWarehouseQuantityExport_CalculatedQuantity"]),
                                   lastCalculation: Convert.ToDateTime(r["ProductShopWarehouseQuantityExport_CalculationDate"])))
            .ToList();
      }

      /// <summary>
      /// One UPDATE per variant is queued, and all of them run together on Execute. The quantity is
      /// formatted with the invariant culture so it reaches SQL with a dot: 12.5 stays 12.5 even
      /// under a comma locale.
      /// </summary>
      private void UpdateCalculatedQuantities(Dictionary<long, decimal> calculatedQuantities)
      {
         using (var dbscript = portal.CreateDBScript())
         {
            dbscript.AddBeginTransaction();
            dbscript.AddCommitAllTransactionsOnExecute();

            foreach (var calculatedQuantity in calculatedQuantities)
            {
               string sql = $@"UPDATE terpProductShopWarehouseQuantityExports
SET ProductShopWarehouseQuantityExport_CalculatedQuantity = {calculatedQuantity.Value.ToString(CultureInfo.InvariantCulture)}
, ProductShopWarehouseQuantityExport_CalculationDate = GETDATE()
WHERE ProductShopWarehouseQuantityExport_ProductVariant_ID = {calculatedQuantity.Key}
AND ProductShopWarehouseQuantityExport_Shop_ID = {shopId}";
               dbscript.AddSQL(sql);
            }

            dbscript.Execute();
         }
      }

      /// <summary>
      /// Clears every quantity for the shop and stamps the date with now, so these rows are not
      /// picked again by the age rule for a day.
      /// </summary>
      private void ResetCalculatedQuantities()
      {
         using (var dbscript = portal.CreateDBScript())
         {
            dbscript.AddBeginTransaction();
            dbscript.AddCommitAllTransactionsOnExecute();

            string sql = $@"UPDATE terpProductShopWarehouseQuantityExports
SET ProductShopWarehouseQuantityExport_CalculatedQuantity = NULL
, ProductShopWarehouseQuantityExport_CalculationDate = GETDATE()
WHERE ProductShopWarehouseQuantityExport_Shop_ID = {shopId}";
            dbscript.AddSQL(sql);

            dbscript.Execute();
         }
      }
   }

	public class StockQuantityCalculator: IStockQuantityCalculator
   {
      private readonly Portal portal;

      public IReadOnlyList<long> WarehouseIds { get; private set; }

      public StockQuantityCalculator(Portal portal)
      {
         this.portal = portal;
      }

      /// <summary>
      /// Loads the warehouse ids linked to the shop; this must run before Calculate, which iterates
      /// WarehouseIds.
      /// </summary>
      public virtual void Init(long shopId)
      {
         string sqlGetWarehouses = $@"SELECT ShopWarehouse_Warehouse_ID
FROM terpShopWarehouses
WHERE ShopWarehouse_Shop_ID = {shopId}";
         WarehouseIds = portal.GetTableNoCacheUpdate(sqlGetWarehouses)
            .GetTableRows()
            .Select(r => Convert.ToInt64(r["ShopWarehouse_Warehouse_ID"]))
            .ToList();
      }

      /// <summary>
      /// Sums the per-warehouse quantities: 10 in one warehouse and 2.5 in another give 12.5, and
      /// no warehouses give 0. Id 0 is rejected.
      /// </summary>
      public virtual decimal Calculate(long productVariantId, StockQuantityCalculationType calculationType)
      {
         if (productVariantId == 0)
            throw new ArgumentException(nameof(productVariantId));

         decimal amountAvailable = 0;
         foreach (long warehouseId in WarehouseIds)
         {
            amountAvailable += CalculatePerWarehouse(productVariantId, warehouseId, calculationType);
         }

         return amountAvailable;
      }

      /// <summary>
      /// Asks the disposition calculation for today only, with start and end date both today.
      /// Available and Forecasted pick their matching quantity, and any other calculation type
      /// falls through to the open-end forecast.
      /// </summary>
      protected virtual decimal CalculatePerWarehouse(long productVariantId, long warehouseId, StockQuantityCalculationType quantityCalculation)
      {
         var productAmounts = Disposition.CalculateAmounts(DateTime.Now.Date, DateTime.Now.Date,
                                                           productVariantId, warehouseId, 0, decimal.Zero);
         return quantityCalculation == StockQuantityCalculationType.Available ? productAmounts.AvailableQuantity :
                quantityCalculation == StockQuantityCalculationType.Forecasted ? productAmounts.ForecastedQuantity
                                                                                : productAmounts.OpenEndForecastedQuantity;
      }
   }
}
