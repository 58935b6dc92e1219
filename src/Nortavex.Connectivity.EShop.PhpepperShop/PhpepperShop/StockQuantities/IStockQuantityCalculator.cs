/*
 * Declares a stock calculator that Init prepares for a shop id. It exposes warehouse ids and
 * returns a decimal quantity for each product variant and calculation type.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop.StockQuantities
{
    using System.Collections.Generic;

    public interface IStockQuantityCalculator
    {
        IReadOnlyList<long> WarehouseIds { get; }
        decimal Calculate(long productVariantId, StockQuantityCalculationType calculationType);
        void Init(long shopId);
    }
}
