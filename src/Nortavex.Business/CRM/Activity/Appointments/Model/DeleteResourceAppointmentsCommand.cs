/*
 * Command listing the resource appointments to remove, copied into its own list at construction.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Nortavex.Business.CRM.Activity.Appointments.Model
{
    public class DeleteResourceAppointmentsCommand : IAppointmentCommand
    {
        public DeleteResourceAppointmentsCommand(IEnumerable<AppointmentResource> resources)
        {
            Resources = new List<AppointmentResource>(resources);
        }

        public IReadOnlyList<AppointmentResource> Resources { get; }

        /// <summary>
        /// Equal when both lists hold equal resources in the same order.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (!(obj is DeleteResourceAppointmentsCommand other))
            {
                return false;
            }
            if (!Resources.SequenceEqual(other.Resources))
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
            foreach (var obj in Resources)
            {
                hashCode ^= obj.GetHashCode();
            }
            return hashCode;
        }
    }
}
