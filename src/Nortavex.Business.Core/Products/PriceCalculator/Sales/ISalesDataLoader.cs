namespace Nortavex.Business.Products.PriceCalculator.Sales
{
    /// <summary>
    /// <see cref="SalesPriceCalculatorSource"/> load strategy contract
    /// </summary>
    public interface ISalesDataLoader
    {
        /// <summary>
        /// Loads the source data for a sales price calculation.
        /// </summary>
        SalesPriceCalculatorSource Load(SalesPriceCalculatorParameters parameters);
    }
}
