namespace Nortavex.Business.Products.PriceCalculator.Purchase
{
    /// <summary>A customer's own IPurchasePriceCalculator that another part registers in the container; when one is
    /// registered, Startup serves IPurchasePriceCalculator with it in place of the built-in one.</summary>
    public interface ICustomPurchasePriceCalculator : IPurchasePriceCalculator
    {
    }
}
