namespace Nortavex.Connectivity.EShop.PhpepperShop.StockQuantities
{
    /// <summary>
    /// A stock quantity calculator that another part registers in the container; when one is
    /// registered, it serves <see cref="IStockQuantityCalculator"/> in place of the built-in one.
    /// </summary>
    public interface ICustomStockQuantityCalculator : IStockQuantityCalculator
    {
    }
}
