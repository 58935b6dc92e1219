namespace Nortavex.Business.CRM.Activity
{
    /// <summary>A customer's own ICalendarEmailService that another part registers in the container; when one is
    /// registered, Startup serves ICalendarEmailService with it in place of the built-in one.</summary>
    public interface ICustomCalendarEmailService : ICalendarEmailService
    {
    }
}
