/*
 * Decides whether a product variant must be restocked under the reorder-point method, and how much
 * to order. Reorder calls GetOrderQuantity, which loads on-hand stock and signed forecast
 * movements for the variant's scope through the repository and adds them into a forecasted stock.
 * It returns zero unless that forecast is at or below the reorder point. Otherwise the
 * two-argument overload turns the shortfall into a quantity rounded up to whole lots and raised to
 * the minimum, and Reorder writes a demand item only for a positive result.
 */
using System.Linq;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Business.Warehouse.Planning
{
    public class ReorderPointCalculation
    {
        protected static readonly System.Diagnostics.TraceSource Trace = new System.Diagnostics.TraceSource("Business.Logistics");

        protected readonly IWarehouseRepository repository;

        protected OblaTec.BW2Browser.Portal Portal { get; }

        public ReorderPointCalculation(OblaTec.BW2Browser.Portal portal, IWarehouseRepository repository)
        {
            this.Portal = portal;
            this.repository = repository;
        }

        /// <summary>
        /// No demand is created for zero, and GetOrderQuantity already maps every non-positive
        /// result to 0.
        /// </summary>
        public void Reorder(ReorderPointParameters reorderPointParameters)
        {
            var quantity = this.GetOrderQuantity(reorderPointParameters);

            if (quantity <= 0)
            {
                return;
            }

            this.repository.CreateDemandItem(reorderPointParameters, quantity);
        }

        public decimal GetOrderQuantity(ReorderPointParameters reorderPointParameters)
        {
            // A zero reorder point is accepted; only a negative one is rejected, with the
            // variant's short text in the message.
            if (reorderPointParameters.ReorderPoint < 0)
            {
                throw new System.ArgumentException($"Product variant [{this.Portal.Cache.GetItemTextShort(reorderPointParameters.ProductVariantId)}] has negative order point [{reorderPointParameters.ReorderPoint}]");
            }

            // Company, site or warehouse ids of 0 add no SQL condition, so a zero WarehouseId sums
            // stock across every warehouse in the scope.
            var filter = new RepositoryFilter
            {
                CompanyId = reorderPointParameters.CompanyId,
                CompanySiteId = reorderPointParameters.CompanySiteId,
                WarehouseId = reorderPointParameters.WarehouseId,

                ProductVariantId = new[] { reorderPointParameters.ProductVariantId },
            };

            var warehouseQuantity = this.repository.LoadQuantities(filter).Sum(x => x.Quantity);
            var warehouseChanges = this.repository.LoadForecastedQuantityChanges(filter).ToList();

            // Outgoing changes arrive already negated by the repository, so a plain sum nets them:
            // stock 20, a purchase of +10 and a sales order of -25 give 5.
            var forecastedStockQuantity = warehouseQuantity + warehouseChanges.Sum(x => x.WarehouseQuantity.Quantity);

            // The grouping and cache lookups below run only when tracing is verbose; the message
            // sums the changes per Boid of the source document.
            if (Trace.Switch.Level >= System.Diagnostics.SourceLevels.Verbose)
            {
                var changesLoggingMessage = warehouseChanges
                    .ToLookup(x => x.SourceDocumentUniqueId.Boid, x => x.WarehouseQuantity.Quantity);

                Trace.Verbose0($"Warehouse [{warehouseQuantity:f2}], changes " +
                    $"[{string.Join(",", changesLoggingMessage.Select(x => $"{this.Portal.Cache.GetItemTextMedium(x.Key)} {x.Sum().ToString("f2")}"))}] " +
                    $"[{this.Portal.Cache.GetItemTextShort(reorderPointParameters.ProductVariantId)}]");
            }

            // A forecast exactly equal to the reorder point still leads to an order.
            if (forecastedStockQuantity > reorderPointParameters.ReorderPoint)
            {
                return 0;
            }

            var orderQuantity = this.GetOrderQuantity(reorderPointParameters, forecastedStockQuantity);

            Trace.Information0(
                $"Forecasted stock value [{forecastedStockQuantity:f2}] is below" +
                $" order point [{reorderPointParameters.ReorderPoint:f2}] for product" +
                $" [{this.Portal.Cache.GetItemTextShort(reorderPointParameters.ProductVariantId)}]." +
                $" Calculated reorder quantity [{orderQuantity:f2}]");

            // Unusual parameters can make the aligned value zero or less; for example, a negative
            // OrderQuantity with ReorderPoint 10 and forecast 4 yields 0.
            if (orderQuantity <= 0)
            {
                return 0;
            }

            return orderQuantity;
        }

        /// <summary>
        /// Example: ReorderPoint 10, forecast 4, OrderQuantity 5 and OrderQuantityMin 12 give a raw
        /// 10-4+1 = 7, and lots of Truncate(6/5)+1 = 2 give 10. Because 12 &gt; 10 and 12 % 5 = 2,
        /// the minimum is then rounded up to (Truncate(12/5)+1)*5 = 15.
        /// </summary>
        public decimal GetOrderQuantity(ReorderPointParameters reorderPointParameters, decimal forecastedStockQuantity)
        {
            // The +1 lifts the forecast one unit above the reorder point, so a later check with
            // this quantity counted returns 0 instead of ordering again.
            decimal orderQuantity = reorderPointParameters.ReorderPoint - forecastedStockQuantity + 1;

            decimal orderQuantityAlignedWithOrderPointParameters = (reorderPointParameters.OrderQuantity == 0)
                ? orderQuantity
                : (System.Math.Truncate((reorderPointParameters.ReorderPoint - forecastedStockQuantity) / reorderPointParameters.OrderQuantity) + 1) * reorderPointParameters.OrderQuantity;

            // An OrderQuantity of 0 or a minimum that is already a whole number of lots is used as
            // is; any other minimum is rounded up to the next lot multiple.
            if (reorderPointParameters.OrderQuantityMin > orderQuantityAlignedWithOrderPointParameters)
            {
                if (reorderPointParameters.OrderQuantity == 0 ||
                    (reorderPointParameters.OrderQuantityMin % reorderPointParameters.OrderQuantity) == 0)
                {
                    orderQuantityAlignedWithOrderPointParameters = reorderPointParameters.OrderQuantityMin;
                }
                else
                {
                    orderQuantityAlignedWithOrderPointParameters =
                        (System.Math.Truncate(reorderPointParameters.OrderQuantityMin / reorderPointParameters.OrderQuantity) + 1) *
                            reorderPointParameters.OrderQuantity;
                }
            }

            if (orderQuantity != orderQuantityAlignedWithOrderPointParameters)
            {
                Trace.Information0(
                    $"Demand quantity [{orderQuantity:f2}] has been changed to [{orderQuantityAlignedWithOrderPointParameters:f2}]" +
                    $" to be aligned with disposition parameters OrderQuantity [{reorderPointParameters.OrderQuantity}]" +
                    $" and OrderQuantityMin [{reorderPointParameters.OrderQuantityMin}]");
            }

            return orderQuantityAlignedWithOrderPointParameters;
        }
    }
}
