namespace Nortavex.Business.CustomerServices.Rental
{
    /// <summary>A customer's own IRentalObjectDispositionLoader that another part registers in the container; when one is
    /// registered, Startup serves IRentalObjectDispositionLoader with it in place of the built-in one.</summary>
    public interface ICustomRentalObjectDispositionLoader : IRentalObjectDispositionLoader
    {
    }
}
