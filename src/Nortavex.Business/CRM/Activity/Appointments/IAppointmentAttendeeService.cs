/*
 * Saves and deletes appointment attendees through a DBScript supplied by the caller.
 */
using System.Collections.Generic;

using OblaTec.BW2Browser.Database;

using Nortavex.ObjectModel;

namespace Nortavex.Business.CRM.Activity.Appointments
{
    public interface IAppointmentAttendeeService
    {
        /// <summary>
        /// Takes the new and original attendee lists plus attendee recurrence ids keyed by long,
        /// and returns an attendee list.
        /// </summary>
        IReadOnlyList<AppointmentAttendee> SaveAttendees(
            DBScript dbs,
            Appointment appointment,
            IReadOnlyList<AppointmentAttendee> attendees,
            IReadOnlyList<AppointmentAttendee> originalAttendees,
            IDictionary<long, ItemUniqueId> attendeeRecurrences);

        void DeleteAttendees(DBScript dbs, IReadOnlyList<AppointmentAttendee> attendees);
    }
}
