/*
 * Pairs a collection of resources with a collection of appointments, typed to ResourceInfo and
 * AppointmentInfo or their subclasses.
 */
using System.Collections.Generic;

namespace Nortavex.Controls.ResourceDisposition
{
    public class ResourceDispositionModel<TResource, TAppointment>
        where TResource : ResourceInfo
        where TAppointment : AppointmentInfo
    {
        public ICollection<TResource> Resources { get; set; }

        public ICollection<TAppointment> Appointments { get; set; }
    }
}
