namespace Nortavex.Business.Sales.Rental
{
    /// <summary>A customer's own IRentalNoteStatusEventService that another part registers in the container; when one is
    /// registered, Startup serves IRentalNoteStatusEventService with it in place of the built-in one.</summary>
    public interface ICustomRentalNoteStatusEventService : IRentalNoteStatusEventService
    {
    }
}
