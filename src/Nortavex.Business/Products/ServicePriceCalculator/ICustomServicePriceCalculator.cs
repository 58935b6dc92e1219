namespace Nortavex.Business.Products.ServicePriceCalculator
{
    /// <summary>A customer's own IServicePriceCalculator that another part registers in the container; when one is
    /// registered, Startup serves IServicePriceCalculator with it in place of the built-in one.</summary>
    public interface ICustomServicePriceCalculator : IServicePriceCalculator
    {
    }
}
