/*
 * Saves and deletes appointment resources through a DBScript supplied by the caller. Saving takes
 * the new and original resource lists and returns a resource list.
 */
using System.Collections.Generic;

using OblaTec.BW2Browser.Database;

namespace Nortavex.Business.CRM.Activity.Appointments
{
    public interface IAppointmentResourceService
    {
        IReadOnlyList<AppointmentResource> SaveResources(
            DBScript dbs,
            Appointment appointment,
            IReadOnlyList<AppointmentResource> resources,
            IReadOnlyList<AppointmentResource> originalResources);

        void DeleteResources(DBScript dbs, IReadOnlyList<AppointmentResource> resources);
    }
}
