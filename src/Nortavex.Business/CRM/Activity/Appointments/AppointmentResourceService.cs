/*
 * Turns an appointment's resource list into create, delete and update steps on a shared DBScript,
 * where each reservation is a ResourceAppointment child item. SaveResources checks that the
 * appointment is a master, compares the new list with the original one, and then runs creation,
 * deletion and update in that order. Creation adds a duplicate check and saves new reservation
 * items, deletion goes through one portal delete info, and update copies the listed appointment
 * fields onto each opened reservation. The portal is the only shared state and is used only for
 * deletes.
 */
using OblaTec.BW2Browser;
using Nortavex.Business;
using static Nortavex.Business.Constants;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Global;
using System;
using System.Collections.Generic;
using System.Linq;
using Nortavex.Business.CRM.Activity.Appointments;
using Nortavex.ObjectModel;

namespace Nortavex.Business.CRM.Activity.Appointments
{
/// <summary>
/// Keeps resource reservations as child activities of a master appointment, written into a DB
/// script.
/// </summary>
public class AppointmentResourceService : IAppointmentResourceService
{
    /// <summary>
    /// Fields copied from the appointment to each reservation; a change to any of them triggers
    /// reservation updates.
    /// </summary>
    private static readonly string[] ResourceReservationUpdateProperties = new[]
    {
        "Activity_DateStart",
        "Activity_DateEnd",
        "Activity_IsAllDay",
        "Activity_Subject",
        "Activity_Project_ID",
        "Activity_ProjectTask_ID",
        "Activity_Product_ID",
        "Activity_Location",
        "Activity_Account_ID",
        "Activity_AccountContact_ID",
        "Activity_AssignedTo_Personnel_ID",
        "Activity_Private_Dimension_ID"
    };

    /// <summary>
    /// Used only to build and perform delete info for reservations.
    /// </summary>
    private readonly Portal portal;

    public AppointmentResourceService(Portal portal)
    {
        this.portal = portal;
    }

    public IReadOnlyList<AppointmentResource> SaveResources(DBScript dbs, Appointment appointment,
        IReadOnlyList<AppointmentResource> resources, IReadOnlyList<AppointmentResource> originalResources)
    {
        // The assertion runs before any script step, so an invalid call adds nothing to the
        // script.
        AssertMasterAppointment(appointment);

        // Relies on resource-based equality: new resources are created, dropped ones deleted, and
        // kept ones updated.
        IReadOnlyList<AppointmentResource> toCreate = resources.Except(originalResources).ToList();
        var toDelete = originalResources.Except(resources).ToList();
        // Intersect yields the elements of originalResources, so the kept reservations carry their
        // stored ids, which the update step requires.
        var toUpdate = originalResources.Intersect(resources).ToList();

        toCreate = CreateResourcesToDBScript(dbs, appointment, toCreate);
        DeleteResourcesToDBScript(dbs, toDelete);
        // Updates are written only when one of the copied fields changed and kept reservations
        // exist; a change to a field outside the list writes no reservation updates.
        if (ResourceReservationUpdateProperties.Any(propertyName => appointment.Properties[propertyName].HasChanged) &&
            toUpdate.Any())
            UpdateResourcesToDBScript(dbs, appointment, toUpdate);

        // Returns the reservations that remain, with ids for the newly created ones.
        return toCreate.Union(toUpdate).ToList();
    }

    public void DeleteResources(DBScript dbs, IReadOnlyList<AppointmentResource> resources)
    {
        DeleteResourcesToDBScript(dbs, resources);
    }

    private IReadOnlyList<AppointmentResource> CreateResourcesToDBScript(DBScript dbs, Appointment appointment,
        IReadOnlyList<AppointmentResource> toCreate)
    {
        // An empty list returns at once, so no duplicate check or mark is added.
        if (!toCreate.Any()) return Array.Empty<AppointmentResource>();

        var masterAppointmentId = appointment.GetMasterItemID();
        if (masterAppointmentId != 0)
        {
            //Means that this appointment exists and is a master appointments
            dbs.AddMark("DuplicatedAppointmentResource");
            // Resources with id 0 are left out of the check.
            var resourceIds = toCreate.Select(x => x.ResouceUniqueId.Id).Where(id => id != 0).ToList();
            if (resourceIds.Any())
            {
                // The Empty check covers non-recycled reservations under this master that already
                // use one of the new resources, and it sits between the two marks.
                dbs.AddCheck(CheckType.Empty, $@"SELECT Activity_ID
FROM terpActivities
WHERE Activity_Master_Activity_ID = {masterAppointmentId}
AND Activity_Resource_ID IN ({string.Join(", ", resourceIds)})
AND Activity_RecycleBin = 0");
            }

            dbs.AddMark("");
        }

        var createdAppointmentResource = new List<AppointmentResource>();
        foreach (var resource in toCreate)
        {
            // Each new resource must lack a reservation id; a violation throws in the middle of
            // the loop, after earlier reservations were already added to the script.
            if (!resource.UniqueId.IsEmpty)
                throw new ArgumentException($"Resource to be created cannot have an id");
            var resourceAppointment = CreateResourceAppointment(appointment, resource);
            resourceAppointment.SaveAndCloseToDBScript(dbs, false);
            // The returned entry keeps the resource and master ids but takes the new reservation's
            // UniqueId, so later saves can update or delete it.
            createdAppointmentResource.Add(new AppointmentResource(resourceAppointment.UniqueId, resource.MasterUniqueId,
                resource.ResouceUniqueId));
        }

        return createdAppointmentResource;
    }

    private ResourceAppointment CreateResourceAppointment(Appointment appointment, AppointmentResource resource)
    {
        // For an appointment that is not yet saved (ID 0), a ResolveID built from its UniqueId is
        // used, so the link to the master is resolved inside the script.
        object masterAppointmentId = appointment.ID != 0
            ? (object)appointment.ID
            : new ResolveID(appointment.UniqueId);
        var resourceAppointment = (ResourceAppointment)appointment.CreateItem(Constants.Activities.Objects.AppointmentResource.Guid, false);
        resourceAppointment.Properties["Activity_Activity_ID"].Value = masterAppointmentId;
        resourceAppointment.Properties["Activity_Master_Activity_ID"].Value = masterAppointmentId;
        resourceAppointment.Properties["Activity_Resource_ID"].Value = resource.ResouceUniqueId.Id;
        resourceAppointment.Properties["Activity_AssignedTo_Personnel_ID"].Value = appointment.AssigneeUniqueId.Id;
        // Reservations are marked as participants so availability queries map them to the master
        // appointment.
        resourceAppointment.Properties["Activity_CreatedAsParticipant"].ManagedValue = true;

        // On creation the fields are set through ManagedValue, whereas the update path sets Value.
        foreach (var propertyName in ResourceReservationUpdateProperties)
        {
            resourceAppointment.Properties[propertyName].ManagedValue = appointment.Properties[propertyName].Value;
        }

        return resourceAppointment;
    }

    private void DeleteResourcesToDBScript(DBScript dbs, IReadOnlyList<AppointmentResource> toDelete)
    {
        if (!toDelete.Any()) return;
        // All deletions are collected into one delete info and performed into the script in a
        // single call.
        var deleteInfo = portal.CreateDeleteInfo(null);
        foreach (var resource in toDelete)
        {
            deleteInfo.DeleteItem(resource.UniqueId.Id, resource.UniqueId.Boid);
        }

        portal.PerformDeleteInfo(deleteInfo, dbs);
    }

    private void UpdateResourcesToDBScript(DBScript dbs, Appointment appointment,
        IReadOnlyList<AppointmentResource> resources)
    {
        foreach (var resource in resources)
        {
            if (resource.UniqueId.IsEmpty)
                throw new ArgumentException($"Resource to be updated must have an id");
            // Each reservation is opened by its stored id and business object id, which is why an
            // empty id throws first.
            var resourceAppointment = appointment.OpenTypedItem<ResourceAppointment>(resource.UniqueId.Id, resource.UniqueId.Boid);
            try
            {
                foreach (var propertyName in ResourceReservationUpdateProperties)
                {
                    resourceAppointment.Properties[propertyName].Value = appointment.Properties[propertyName].Value;
                }

                resourceAppointment.SaveAndCloseToDBScript(dbs, false);
            }
            finally
            {
                // The item is closed even if the save fails.
                BusinessItem.CloseItemIfOpen(resourceAppointment);
            }
        }
    }

    private void AssertMasterAppointment(Appointment appointment)
    {
        // Resources may change only on the master appointment, never on a participant copy.
        if (appointment.IsAttendeeAppointment)
            throw new InvalidOperationException("Resources cannot be changed from an attendee appointment");
        // A saved appointment with a master id must be its own master: ID 42 with master 42
        // passes, ID 42 with master 17 throws, and ID 0 or master 0 skips the check.
        if (appointment.ID != 0 && appointment.GetMasterItemID() != 0 &&
            appointment.GetMasterItemID() != appointment.ID)
        {
            throw new InvalidOperationException(
                $"An appointment is not an attendee appointment but has id {appointment.ID} different from master appointment {appointment.GetMasterItemID()}");
        }
    }
}
}
