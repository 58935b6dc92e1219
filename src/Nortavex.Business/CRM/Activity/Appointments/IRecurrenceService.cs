/*
 * Creates, deletes, completes and reads appointment recurrences, with every change made through a
 * DBScript.
 */
using System;
using System.Collections.Generic;

using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;

using Nortavex.ObjectModel;
using Nortavex.Business.Recurrence;

namespace Nortavex.Business.CRM.Activity.Appointments
{
    public interface IRecurrenceService
    {
        /// <summary>
        /// Both Create overloads return pairs that match a recurrence id with its attendee
        /// recurrence id.
        /// </summary>
        IReadOnlyList<(ItemUniqueId RecurrenceId, ItemUniqueId AttendeeRecurrenceId)> Create(
            DBScript dbs,
            Appointment appointment,
            Recurrence.Recurrence recurrencePattern);

        /// <summary>
        /// Builds from a recurrence appointment with explicit attendees and resources instead of
        /// from a pattern.
        /// </summary>
        IReadOnlyList<(ItemUniqueId RecurrenceId, ItemUniqueId AttendeeRecurrenceId)> Create(
            DBScript dbs,
            RecurrenceAppointment recurrence,
            IReadOnlyList<AppointmentAttendee> attendees,
            IReadOnlyList<AppointmentResource> resources);

        void DeleteExceptAppointment(DBScript dbs, long recurrenceId, long appointmentId);
        void Complete(DBScript dbs, long recurrenceId, DateTime endDate);

        /// <summary>
        /// Reads the same id pairs for an existing appointment, without needing a DBScript.
        /// </summary>
        IReadOnlyList<(ItemUniqueId RecurrenceId, ItemUniqueId AttendeeRecurrenceId)> GetAttendeeRecurrences(
            Appointment appointment);
    }
}
