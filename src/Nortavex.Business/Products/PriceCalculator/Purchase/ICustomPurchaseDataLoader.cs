namespace Nortavex.Business.Products.PriceCalculator.Purchase
{
    /// <summary>A customer's own IPurchaseDataLoader that another part registers in the container; when one is
    /// registered, Startup serves IPurchaseDataLoader with it in place of the built-in one.</summary>
    public interface ICustomPurchaseDataLoader : IPurchaseDataLoader
    {
    }
}
