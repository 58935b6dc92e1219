namespace Nortavex.Business.Products.ServicePriceCalculator
{
    /// <summary>A customer's own IServiceDataLoader that another part registers in the container; when one is
    /// registered, Startup serves IServiceDataLoader with it in place of the built-in one.</summary>
    public interface ICustomServiceDataLoader : IServiceDataLoader
    {
    }
}
