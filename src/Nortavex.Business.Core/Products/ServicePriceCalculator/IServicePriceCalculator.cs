namespace Nortavex.Business.Products.ServicePriceCalculator
{
    /// <summary>
    /// Service price calculator contract
    /// </summary>
    public interface IServicePriceCalculator
    {
        /// <summary>
        /// Returns service price info, not a PriceAndDiscount.
        /// </summary>
        ServicePriceInfo Calculate(ServicePriceCalculatorParameters parameters);
    }
}
