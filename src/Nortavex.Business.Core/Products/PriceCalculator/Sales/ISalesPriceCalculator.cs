namespace Nortavex.Business.Products.PriceCalculator.Sales
{
    /// <summary>
    /// Sales price calculator contract
    /// </summary>
    public interface ISalesPriceCalculator
    {
        /// <summary>
        /// Returns both the price and the discount.
        /// </summary>
        PriceAndDiscount Calculate(SalesPriceCalculatorParameters parameters);
    }
}
