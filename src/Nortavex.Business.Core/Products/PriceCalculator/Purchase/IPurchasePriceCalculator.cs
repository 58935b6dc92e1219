namespace Nortavex.Business.Products.PriceCalculator.Purchase
{
    /// <summary>
    /// Purchase price calculator contract
    /// </summary>
    public interface IPurchasePriceCalculator
    {
        /// <summary>
        /// Returns both the price and the discount.
        /// </summary>
        PriceAndDiscount Calculate(PurchasePriceCalculatorParameters parameters);
    }
}
