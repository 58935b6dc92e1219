namespace Nortavex.Business.Products.PriceCalculator.Sales
{
    /// <summary>A customer's own ISalesPriceCalculator that another part registers in the container; when one is
    /// registered, Startup serves ISalesPriceCalculator with it in place of the built-in one.</summary>
    public interface ICustomSalesPriceCalculator : ISalesPriceCalculator
    {
    }
}
