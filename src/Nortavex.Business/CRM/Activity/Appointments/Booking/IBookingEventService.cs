/*
 * Queues booking updates and deletions onto a DBScript supplied by the caller.
 */
using OblaTec.BW2Browser.Database;

using Nortavex.ObjectModel;

namespace Nortavex.Business.CRM.Activity.Appointments.Booking
{
    public interface IBookingEventService
    {
        void QueueAppointmentUpdatedToDBScript(
            OblaTec.BW2Browser.Database.DBScript dbs,
            AppointmentBooking appointmentBooking,
            Appointment appointment);

        /// <summary>
        /// A deletion takes the appointment's unique id separately and uses an attendee event
        /// source instead of the full appointment.
        /// </summary>
        void QueueAppointmentDeletedToDBScript(
            OblaTec.BW2Browser.Database.DBScript dbs,
            ItemUniqueId appointmentUniqueId,
            AppointmentBooking appointmentBooking,
            IAppointmentAttendeeEventSource appointment);
    }
}
