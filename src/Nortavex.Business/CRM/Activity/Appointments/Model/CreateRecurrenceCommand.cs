/*
 * Command carrying a recurrence pattern with its attendees and resources. It also acts as the
 * IEmployeeRecurrenceResolver that later creation commands in the same list hold. The attendee and
 * resource inputs are copied into new lists.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Nortavex.Business.Recurrence;
using Nortavex.ObjectModel;

namespace Nortavex.Business.CRM.Activity.Appointments.Model
{
    public class CreateRecurrenceCommand : IAppointmentCommand, IEmployeeRecurrenceResolver
    {
        public Recurrence.Recurrence RecurrencePattern { get; }
        public IReadOnlyList<AppointmentAttendee> Attendees { get; }
        public IReadOnlyList<AppointmentResource> Resources { get; }

        /// <summary>
        /// Set from outside after construction. GetEmployeeRecurrenceIds returns a new dictionary
        /// keyed by each key's numeric Id.
        /// </summary>
        public Dictionary<ItemUniqueId, ItemUniqueId> EmployeeRecurrenceIds { get; set; }
        public IDictionary<long, ItemUniqueId> GetEmployeeRecurrenceIds()
        {
            return EmployeeRecurrenceIds.ToDictionary(x => x.Key.Id, x => x.Value);
        }

        public CreateRecurrenceCommand(Recurrence.Recurrence pattern)
            : this(pattern, Array.Empty<AppointmentAttendee>(), Array.Empty<AppointmentResource>())
        {
        }

        public CreateRecurrenceCommand(Recurrence.Recurrence pattern, IEnumerable<AppointmentAttendee> attendees)
            : this(pattern, attendees, Array.Empty<AppointmentResource>())
        {
        }

        public CreateRecurrenceCommand(Recurrence.Recurrence pattern, IEnumerable<AppointmentAttendee> attendees, IEnumerable<AppointmentResource> resources)
        {
            this.RecurrencePattern = pattern;
            this.Attendees = new List<AppointmentAttendee>(attendees);
            this.Resources = new List<AppointmentResource>(resources);
        }

        /// <summary>
        /// Equal when the patterns report no differences and the attendees match in order;
        /// resources and EmployeeRecurrenceIds are not compared.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (!(obj is CreateRecurrenceCommand other))
            {
                return false;
            }
            if (RecurrencePattern.GetDifferences(other.RecurrencePattern) != RecurrenceDifferences.None)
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
        /// XORs the pattern hash with each attendee hash, so attendee order does not change the
        /// value.
        /// </summary>
        public override int GetHashCode()
        {
            var hashCode = RecurrencePattern.GetHashCode();
            foreach (var attendee in Attendees)
            {
                hashCode ^= attendee.GetHashCode();
            }
            return hashCode;
        }
    }
}
