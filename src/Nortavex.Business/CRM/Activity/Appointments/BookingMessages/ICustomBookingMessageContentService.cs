namespace Nortavex.Business.CRM.Activity.Appointments.BookingMessages
{
    /// <summary>A customer's own IBookingMessageContentService that another part registers in the container; when one is
    /// registered, Startup serves IBookingMessageContentService with it in place of the built-in one.</summary>
    public interface ICustomBookingMessageContentService : IBookingMessageContentService
    {
    }
}
