namespace Nortavex.Business.Sales.Rental
{
    /// <summary>A customer's own IRentalNotePauseController that another part registers in the container; when one is
    /// registered, Startup serves IRentalNotePauseController with it in place of the built-in one.</summary>
    public interface ICustomRentalNotePauseController : IRentalNotePauseController
    {
    }
}
