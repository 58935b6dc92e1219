/*
 * Command carrying attendee records to create, optionally tied to a recurrence resolver; the input
 * is copied into a new list at construction.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Nortavex.Business.CRM.Activity.Appointments.Model
{
    public class CreateAttendeeAppointmentsCommand : IAppointmentCommand
    {
        public IReadOnlyList<AppointmentAttendee> Attendees { get; }
        public IEmployeeRecurrenceResolver RecurrenceResolver { get; }

        /// <summary>
        /// This constructor leaves the resolver null, as Build does for new single-occurrence
        /// attendees.
        /// </summary>
        public CreateAttendeeAppointmentsCommand(IEnumerable<AppointmentAttendee> attendees)
            : this(attendees, recurrenceResolver: null)
        {
        }

        public CreateAttendeeAppointmentsCommand(IEnumerable<AppointmentAttendee> attendees, IEmployeeRecurrenceResolver recurrenceResolver)
        {
            this.Attendees = new List<AppointmentAttendee>(attendees);
            this.RecurrenceResolver = recurrenceResolver;
        }

        /// <summary>
        /// Equality compares only the attendee lists, element by element in order; the resolver is
        /// ignored.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (!(obj is CreateAttendeeAppointmentsCommand other))
            {
                return false;
            }
            return Attendees.SequenceEqual(other.Attendees);
        }

        public override int GetHashCode()
        {
            return base.GetHashCode();
        }
    }
}
