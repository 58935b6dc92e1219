/*
 * Marks a booking command as a cancellation; it adds nothing to its base.
 */
namespace Nortavex.Business.CRM.Activity.Appointments.Booking
{
    public class QueueBookingCancellationCommand : QueueBookingCommand
    {
    }
}
