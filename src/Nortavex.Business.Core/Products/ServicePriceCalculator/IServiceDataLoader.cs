namespace Nortavex.Business.Products.ServicePriceCalculator
{
    /// <summary>
    /// <see cref="ServicePriceCalculatorSource"/> load strategy contract
    /// </summary>
    public interface IServiceDataLoader
    {
        /// <summary>
        /// Loads the source data for a service price calculation.
        /// </summary>
        ServicePriceCalculatorSource Load(ServicePriceCalculatorParameters parameters);
    }
}
