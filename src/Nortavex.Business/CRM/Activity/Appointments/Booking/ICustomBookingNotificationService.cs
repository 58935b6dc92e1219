namespace Nortavex.Business.CRM.Activity.Appointments.Booking
{
    /// <summary>A customer's own IBookingNotificationService that another part registers in the container; when one is
    /// registered, Startup serves IBookingNotificationService with it in place of the built-in one.</summary>
    public interface ICustomBookingNotificationService : IBookingNotificationService
    {
    }
}
