/*
 * Carries the current and original attendee lists plus a recurrence resolver. Each list is copied
 * into a new List at construction, so later changes to the passed sequences don't reach it.
 * Equality compares only the current attendees, in order.
 */
using System.Collections.Generic;
using System.Linq;

namespace Nortavex.Business.CRM.Activity.Appointments.Model
{
    public class SaveAttendeeAppointmentsCommand : IAppointmentCommand
    {
        public IReadOnlyList<AppointmentAttendee> Attendees { get; }
        public IReadOnlyList<AppointmentAttendee> OriginalAttendees { get; }
        public IEmployeeRecurrenceResolver RecurrenceResolver { get; }
        public SaveAttendeeAppointmentsCommand(IEnumerable<AppointmentAttendee> attendees, IEnumerable<AppointmentAttendee> originalAttendees, IEmployeeRecurrenceResolver recurrenceResolver)
        {
            Attendees = new List<AppointmentAttendee>(attendees);
            OriginalAttendees = new List<AppointmentAttendee>(originalAttendees);
            RecurrenceResolver = recurrenceResolver;
        }

        public override bool Equals(object obj)
        {
            var command = obj as SaveAttendeeAppointmentsCommand;
            if (command == null)
            {
                return false;
            }
            // Original attendees and the resolver are ignored. Two commands whose attendees match
            // but are in a different order are unequal.
            return Attendees.SequenceEqual(command.Attendees);
        }

        public override int GetHashCode()
        {
            return base.GetHashCode();
        }
    }
}
