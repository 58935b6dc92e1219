namespace Nortavex.Business.Products.PriceCalculator.Purchase
{
    /// <summary>
    /// <see cref="PurchasePriceCalculatorSource"/> load strategy contract
    /// </summary>
    public interface IPurchaseDataLoader
    {
        /// <summary>
        /// Loads the source data for a purchase price calculation.
        /// </summary>
        PurchasePriceCalculatorSource Load(PurchasePriceCalculatorParameters parameters);
    }
}
