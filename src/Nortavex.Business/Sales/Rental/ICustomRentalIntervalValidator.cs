namespace Nortavex.Business.Sales.Rental
{
    /// <summary>A customer's own IRentalIntervalValidator that another part registers in the container; when one is
    /// registered, Startup serves IRentalIntervalValidator with it in place of the built-in one.</summary>
    public interface ICustomRentalIntervalValidator : IRentalIntervalValidator
    {
    }
}
