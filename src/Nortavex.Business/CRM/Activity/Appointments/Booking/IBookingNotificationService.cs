/*
 * Handles queued booking commands, with one method for each command type: created, updated,
 * cancellation and reminder.
 */
using Nortavex.Business.CRM.Activity.Appointments.AttendeeEvents;

namespace Nortavex.Business.CRM.Activity.Appointments.Booking
{
    public interface IBookingNotificationService
    {
        void HandleBookingCreated(QueueBookingCreatedCommand command);

        void HandleBookingUpdated(QueueBookingUpdatedCommand command);

        void HandleBookingCancellation(QueueBookingCancellationCommand command);

        void HandleBookingReminder(QueueBookingReminderCommand command);
    }
}
