/*
 * Command carrying resource records to create, optionally tied to a recurrence resolver; the input
 * is copied into a new list at construction.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Nortavex.Business.CRM.Activity.Appointments.Model
{
    public class CreateResourceAppointmentsCommand : IAppointmentCommand
    {
        public IReadOnlyList<AppointmentResource> Resources { get; }
        public IEmployeeRecurrenceResolver RecurrenceResolver { get; }

        /// <summary>
        /// This constructor leaves the resolver null, as Build does for new single-occurrence
        /// resources.
        /// </summary>
        public CreateResourceAppointmentsCommand(IEnumerable<AppointmentResource> resources)
            : this(resources, recurrenceResolver: null)
        {
        }

        public CreateResourceAppointmentsCommand(IEnumerable<AppointmentResource> resources, IEmployeeRecurrenceResolver recurrenceResolver)
        {
            this.Resources = new List<AppointmentResource>(resources);
            this.RecurrenceResolver = recurrenceResolver;
        }

        /// <summary>
        /// Equality compares only the resource lists, element by element in order; the resolver is
        /// ignored.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (!(obj is CreateResourceAppointmentsCommand other))
            {
                return false;
            }
            return Resources.SequenceEqual(other.Resources);
        }

        public override int GetHashCode()
        {
            return base.GetHashCode();
        }
    }
}
