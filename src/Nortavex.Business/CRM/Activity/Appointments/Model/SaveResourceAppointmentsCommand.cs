/*
 * Carries the current and original resource lists, each copied into a new List at construction;
 * equality compares only the current resources, in order, using their own Equals.
 */
using System.Collections.Generic;
using System.Linq;

namespace Nortavex.Business.CRM.Activity.Appointments.Model
{
    public class SaveResourceAppointmentsCommand : IAppointmentCommand
    {
        public IReadOnlyList<AppointmentResource> Resources { get; }
        public IReadOnlyList<AppointmentResource> OriginalResources { get; }
        /// <summary>
        /// The capitalized parameter shadows the property, so this.Resources is needed to assign
        /// it.
        /// </summary>
        public SaveResourceAppointmentsCommand(IEnumerable<AppointmentResource> Resources, IEnumerable<AppointmentResource> originalResources)
        {
            this.Resources = new List<AppointmentResource>(Resources);
            OriginalResources = new List<AppointmentResource>(originalResources);
        }

        public override bool Equals(object obj)
        {
            var command = obj as SaveResourceAppointmentsCommand;
            if (command == null)
            {
                return false;
            }
            // OriginalResources plays no part in equality.
            return Resources.SequenceEqual(command.Resources);
        }

        public override int GetHashCode()
        {
            return base.GetHashCode();
        }
    }
}
