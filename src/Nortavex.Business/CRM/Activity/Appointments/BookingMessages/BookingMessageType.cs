/*
 * The four kinds of booking message: creation, update, cancellation and reminder.
 */
namespace Nortavex.Business.CRM.Activity.Appointments.BookingMessages
{
    public enum BookingMessageType
    {
        Creation,
        Update,
        Cancellation,
        Reminder
    }
}
