namespace Nortavex.Business.Sales.Rental
{
    /// <summary>A customer's own IRentalObjectStatusUpdater that another part registers in the container; when one is
    /// registered, Startup serves IRentalObjectStatusUpdater with it in place of the built-in one.</summary>
    public interface ICustomRentalObjectStatusUpdater : IRentalObjectStatusUpdater
    {
    }
}
