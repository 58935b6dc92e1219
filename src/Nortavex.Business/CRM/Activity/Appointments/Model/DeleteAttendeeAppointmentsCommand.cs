/*
 * Command listing the attendee appointments to remove, copied into its own list at construction.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Nortavex.Business.CRM.Activity.Appointments.Model
{
    public class DeleteAttendeeAppointmentsCommand : IAppointmentCommand
    {
        public DeleteAttendeeAppointmentsCommand(IEnumerable<AppointmentAttendee> attendees)
        {
            Attendees = new List<AppointmentAttendee>(attendees);
        }

        public IReadOnlyList<AppointmentAttendee> Attendees { get; }

        /// <summary>
        /// Equal when both lists hold equal attendees in the same order.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (!(obj is DeleteAttendeeAppointmentsCommand other))
            {
                return false;
            }
            if (!Attendees.SequenceEqual(other.Attendees))
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// XOR of element hashes, which is 0 for an empty list and independent of order, so equal
        /// lists hash alike.
        /// </summary>
        public override int GetHashCode()
        {
            var hashCode = 0;
            foreach (var obj in Attendees)
            {
                hashCode ^= obj.GetHashCode();
            }
            return hashCode;
        }
    }
}
