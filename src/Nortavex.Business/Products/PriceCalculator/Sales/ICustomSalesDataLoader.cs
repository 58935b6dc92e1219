namespace Nortavex.Business.Products.PriceCalculator.Sales
{
    /// <summary>A customer's own ISalesDataLoader that another part registers in the container; when one is
    /// registered, Startup serves ISalesDataLoader with it in place of the built-in one.</summary>
    public interface ICustomSalesDataLoader : ISalesDataLoader
    {
    }
}
