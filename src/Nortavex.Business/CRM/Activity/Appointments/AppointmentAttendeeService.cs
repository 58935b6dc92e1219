/*
 * Keeps the per-attendee items of a master appointment in step with its attendee list, writing
 * every change into a DBScript instead of saving directly. SaveAttendees compares the new and
 * original lists and queues a child appointment for each new employee attendee and a relation item
 * for each other new attendee. It also deletes removed attendees and copies changed master
 * properties onto the remaining employee children. Creation first adds duplicate checks when the
 * master already has a stored id. DeleteAttendees force-deletes a given list. No state is shared
 * between calls except the portal passed to the constructor.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Global;
using System;
using System.Collections.Generic;
using System.Linq;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.CRM.Activity;
using Nortavex.ObjectModel;

namespace Nortavex.Business.CRM.Activity.Appointments
{
    public class AppointmentAttendeeService :
        IAppointmentAttendeeService
    {
        /// <summary>
        /// Master properties copied into a new employee child. The update list below is narrower,
        /// so status, show-as, team, remarks, reminder and similar values are set at creation and
        /// not overwritten by later master edits.
        /// </summary>
        private static readonly string[] AttendeeAppointmentCreateProperties =
        {
            "Activity_TID", "Activity_Status_Dimension_ID", "Activity_ShowTimeAs_Dimension_ID",
            "Activity_AssignedTo_Team_ID", "Activity_Remarks", "Activity_Private_Dimension_ID",
            "Activity_Priority_Dimension_ID", "Activity_Flag_Dimension_ID", "Activity_Keywords",
            "Activity_Item_ID", "Activity_Icon_Dimension_ID", "Activity_DateStart", "Activity_DateEnd",
            "Activity_IsAllDay", "Activity_DateReminder", "Activity_Subject", "Activity_Project_ID", "Activity_ProjectTask_ID",
            "Activity_Product_ID", "Activity_Location", "Activity_Account_ID", "Activity_AccountContact_ID", "Activity_IsRecurrenceException", "CalendarActivity_DateOriginalStart"
        };

        /// <summary>
        /// Used twice: SaveAttendees updates children only if one of these properties changed on
        /// the master, and UpdateAttendeesToDBScript copies exactly these onto each employee child.
        /// </summary>
        private static readonly string[] AttendeeAppointmentUpdateProperties =
        {
            "Activity_DateStart", "Activity_DateEnd",
            "Activity_IsAllDay", "Activity_Subject", "Activity_Project_ID", "Activity_ProjectTask_ID",
            "Activity_Product_ID", "Activity_Location", "Activity_Account_ID", "Activity_AccountContact_ID", "Activity_Private_Dimension_ID", "Activity_IsRecurrenceException", "CalendarActivity_DateOriginalStart"
        };
        private readonly Portal portal;

        public AppointmentAttendeeService(Portal portal)
        {
            this.portal = portal;
        }

        /// <summary>
        /// Set operations use AppointmentAttendee's own equality. Intersect returns elements from
        /// originalAttendees, so toUpdate keeps the stored ids that the update step requires, while
        /// toCreate entries must not have an id yet. The result holds the created attendees with
        /// their new ids plus the kept ones; Union drops duplicates.
        /// </summary>
        public IReadOnlyList<AppointmentAttendee> SaveAttendees(DBScript dbs, Appointment appointment, IReadOnlyList<AppointmentAttendee> attendees,
            IReadOnlyList<AppointmentAttendee> originalAttendees, IDictionary<long, ItemUniqueId> attendeeRecurrences)
        {
            this.AssertMasterAppointment(appointment);

            IReadOnlyList<AppointmentAttendee> toCreate = attendees.Except(originalAttendees).ToList();
            IReadOnlyList<AppointmentAttendee> toDelete = originalAttendees.Except(attendees).ToList();
            IReadOnlyList<AppointmentAttendee> toUpdate = originalAttendees.Intersect(attendees).ToList();
            // Reassigned because creation returns new AppointmentAttendee values that carry the
            // ids of the queued items.
            toCreate = this.CreateAttendeesToDBScript(dbs, appointment, toCreate, attendeeRecurrences);
            this.DeleteAttendeesToDBScript(dbs, toDelete);
            // If none of the listed master properties changed, no child is opened; both conditions
            // must hold for the copy.
            if (AttendeeAppointmentUpdateProperties.Any(propertyName => appointment.Properties[propertyName].HasChanged) && toUpdate.Any())
            {
                this.UpdateAttendeesToDBScript(dbs, appointment, toUpdate);
            }
            return toCreate.Union(toUpdate).ToList();
        }

        /// <summary>
        /// Unlike the deletion in SaveAttendees, every item here is marked for force deletion.
        /// </summary>
        public void DeleteAttendees(DBScript dbs, IReadOnlyList<AppointmentAttendee> attendees)
        {
            this.DeleteAttendeesToDBScript(dbs, attendees, true);
        }

        /// <summary>
        /// Returns an empty array for an empty list without touching the script.
        /// attendeeRecurrences maps an employee id to the series item that this employee's child
        /// must belong to.
        /// </summary>
        private IReadOnlyList<AppointmentAttendee> CreateAttendeesToDBScript(DBScript dbs, Appointment appointment, 
            IReadOnlyList<AppointmentAttendee> toCreate, IDictionary<long, ItemUniqueId> attendeeRecurrences)
        {
            if (!toCreate.Any())
            {
                return Array.Empty<AppointmentAttendee>();
            }

            var masterItemId = appointment.GetMasterItemID();
            // Duplicate checks are added only when the master already has a stored id.
            if (masterItemId != 0)
            {
                // The checks are added between this mark and the empty mark below. They query
                // existing non-recycled children for the same employees, relations from the master
                // to those employees, and external invitations to any of the given emails.
                dbs.AddMark("DuplicatedAppointmentAttendee");
                // Zero ids are left out. When none remain, the employee checks are skipped, so no
                // empty IN list is written.
                var createdEmployeeIds = toCreate.Select(x => x.RelatedItemUniqueId.Id).Where(id => id != 0).ToList();
                if (createdEmployeeIds.Any())
                {
                    dbs.AddCheck(CheckType.NonEmpty, $@"SELECT Activity_ID
FROM terpActivities
WHERE Activity_Master_Activity_ID = {masterItemId}
AND Activity_AssignedTo_Personnel_ID IN ({string.Join(", ", createdEmployeeIds)})
AND Activity_RecycleBin = 0");
                    dbs.AddCheck(CheckType.NonEmpty, $@"SELECT ItemRelation_ID
FROM terpItemsRelations
JOIN twofCalendarActivities ON CalendarActivity_ID = ItemRelation_ID
WHERE ItemRelation_First_Item_ID = {masterItemId}
AND ItemRelation_Second_Item_ID IN ({string.Join(", ", createdEmployeeIds)})");
                }

                // Every email in toCreate goes into the IN list through CDBStr, employee attendees
                // included. toCreate is non-empty here, so the list is never empty.
                var externalEmails = string.Join(", ", toCreate.Select(x => BW2GlobalModule.CDBStr(x.Email)));

                dbs.AddCheck(CheckType.NonEmpty, $@"SELECT ItemRelation_ID
FROM terpItemsRelations
JOIN twofCalendarActivities ON CalendarActivity_ID = ItemRelation_ID
WHERE ItemRelation_First_Item_ID = {masterItemId}
AND ItemRelation_Second_Item_ID = 0 AND CalendarActivity_InvitationEmail IN ({externalEmails})");
                dbs.AddMark(string.Empty);
            }

            var attendees = new List<AppointmentAttendee>();
            foreach (var attendee in toCreate)
            {
                // An attendee with an id already exists and would belong in the update set.
                if (!attendee.UniqueId.IsEmpty)
                {
                    throw new ArgumentException("Attendee to be created cannot have an id");
                }
                BusinessItem newItem = null;
                if (attendee.RelatedItemUniqueId.Boid == Constants.Organization.Objects.Employee.Id)
                {
                    newItem = this.CreateEmployeeAttendeeAppointment(appointment, attendee);
                    // A stored series id is written as it is. A series queued in the same script
                    // has id 0 and is referenced by ResolveID on its Guid, so the id is filled in
                    // when the script runs.
                    if (attendeeRecurrences.TryGetValue(attendee.RelatedItemUniqueId.Id, out var recurrenceId))
                    {
                        newItem.Properties["Activity_Recurrence_ID"].Value = recurrenceId.Id != 0
                            ? recurrenceId.Id as object
                            : new ResolveID(recurrenceId.Guid);

                    }
                }
                else
                {
                    newItem = this.CreateExternalAttendeeAppointment(appointment, attendee);
                }

                // Queued, not saved yet; newItem.UniqueId is still read on the next line for the
                // returned attendee.
                newItem.SaveAndCloseToDBScript(dbs, false);
                attendees.Add(new AppointmentAttendee(newItem.UniqueId, attendee.MasterUniqueId, attendee.RelatedItemUniqueId, attendee.Email, attendee.InvitationStatusId));
            }

            return attendees;
        }

        private BusinessItem CreateExternalAttendeeAppointment(Appointment appointment, AppointmentAttendee attendee)
        {
            // An unsaved master (ID 0) is referenced by ResolveID on its unique id, so the script
            // can supply its id.
            var masterItemId = appointment.ID != 0 ? appointment.ID as object : new ResolveID(appointment.UniqueId);
            var masterAppointment = appointment.CreateItem(Constants.Activities.Objects.AppointmentExternalParticipant.Guid, false);
            masterAppointment.Properties["ItemRelation_First_Item_ID"].Value = masterItemId;
            // The external duplicate check above looks for relations whose second item id is 0
            // together with a matching invitation email.
            masterAppointment.Properties["ItemRelation_Second_Item_ID"].Value = attendee.RelatedItemUniqueId.Id;
            masterAppointment.Properties["CalendarActivity_InvitationEmail"].ManagedValue = attendee.Email;
            // Every new invitation starts as pending, for external and employee attendees alike.
            masterAppointment.Properties["CalendarActivity_InvitationStatus_Dimension_ID"].ManagedValue = Constants.Activities.Dimensions.AppointmentInvitationStatusPending.Id;
            masterAppointment.Properties["CalendarActivity_OrganizerName"].ManagedValue = appointment.Organizer.Name;
            masterAppointment.Properties["CalendarActivity_OrganizerEmail"].ManagedValue = appointment.Organizer.Email;
            return masterAppointment;
        }

        private Appointment CreateEmployeeAttendeeAppointment(Appointment appointment, AppointmentAttendee attendee)
        {
            // Same master reference as for external attendees; it is written both as the parent
            // activity and as the master activity.
            var masterItemId = appointment.ID != 0 ? appointment.ID as object : new ResolveID(appointment.UniqueId);
            var childAppointment = (Appointment) appointment.CreateItem(Constants.Activities.Objects.Appointment.Guid, false);
            childAppointment.Properties["Activity_Activity_ID"].Value = masterItemId;
            childAppointment.Properties["Activity_Master_Activity_ID"].Value = masterItemId;
            childAppointment.Properties["Activity_AssignedTo_Personnel_ID"].Value = attendee.RelatedItemUniqueId.Id;
            // The child is assigned to the attendee's employee, and the master's assignee is
            // recorded as the one who assigned it.
            childAppointment.Properties["Activity_AssignedFrom_Personnel_ID"].Value = appointment.AssigneeUniqueId.Id;
            childAppointment.Properties["Activity_CreatedAsParticipant"].ManagedValue = true;
            childAppointment.Properties["CalendarActivity_InvitationEmail"].ManagedValue = attendee.Email;
            childAppointment.Properties["CalendarActivity_InvitationStatus_Dimension_ID"].ManagedValue = Constants.Activities.Dimensions.AppointmentInvitationStatusPending.Id;
            childAppointment.Properties["CalendarActivity_OrganizerName"].ManagedValue = appointment.Organizer.Name;
            childAppointment.Properties["CalendarActivity_OrganizerEmail"].ManagedValue = appointment.Organizer.Email;
            // Copies each listed master value onto the child, including dates, subject, privacy,
            // project links and reminder.
            foreach (var propertyName in AttendeeAppointmentCreateProperties)
            {
                childAppointment.Properties[propertyName].ManagedValue = appointment.Properties[propertyName].Value;
            }

            return childAppointment;
        }

        /// <summary>
        /// Builds one delete operation for the whole list and hands it to the portal together with
        /// the script. An empty list returns before a delete info is created.
        /// </summary>
        private void DeleteAttendeesToDBScript(DBScript dbs,
                                               IReadOnlyList<AppointmentAttendee> toDelete, bool forceDelete = false)
        {
            if (!toDelete.Any())
            {
                return;
            }

            var deleteInfo = this.portal.CreateDeleteInfo(null);
            // Marks the deletion as coming from the master appointment.
            deleteInfo.set_CustomItem("deletingmasterappointment", "1");
            foreach (AppointmentAttendee appointmentAttendee in toDelete)
            {
                if (forceDelete) deleteInfo.SetForceDelete(appointmentAttendee.UniqueId.Id);
                deleteInfo.DeleteItem(appointmentAttendee.UniqueId);
            }

            this.portal.PerformDeleteInfo(deleteInfo, dbs);
        }
        
        /// <summary>
        /// Only employee attendees have a child appointment to update; other attendees are passed
        /// over.
        /// </summary>
        private void UpdateAttendeesToDBScript(DBScript dbs, Appointment appointment, IReadOnlyList<AppointmentAttendee> attendees)
        {
            foreach (var appointmentAttendee in attendees)
            {
                if (appointmentAttendee.UniqueId.IsEmpty)
                {
                    throw new ArgumentException("Attendee to be updated must have an id");
                }
                if (appointmentAttendee.RelatedItemUniqueId.Boid == Constants.Organization.Objects.Employee.Id)
                {
                    var childAppointment = appointment.OpenTypedItem<Appointment>(appointmentAttendee.UniqueId.Id, 
                        appointmentAttendee.UniqueId.Boid, BusinessItem.OpenStyle.Normal);

                    try
                    {
                        // The reminder keeps its distance from the start, not its clock time. For
                        // example, start 10:00 with reminder 09:45 gives 15 minutes; if the copied
                        // master start is 14:00, the reminder becomes 13:45. An empty reminder
                        // stays empty.
                        var reminderTimeBefore = childAppointment.Properties["Activity_DateReminder"].IsEmpty
                            ? null as TimeSpan?
                            : childAppointment.StartDate - childAppointment.Properties["Activity_DateReminder"].ValueAsDateTime;
                        foreach (var propertyName in AttendeeAppointmentUpdateProperties)
                        {
                            childAppointment.Properties[propertyName].Value = appointment.Properties[propertyName].Value;
                        }

                        if (reminderTimeBefore.HasValue)
                        {
                            childAppointment.Properties["Activity_DateReminder"].Value = childAppointment.StartDate.Add(-reminderTimeBefore.Value);
                        }
                        childAppointment.SaveAndCloseToDBScript(dbs, false);
                    }
                    finally
                    {
                        // Runs whether or not the copy or save threw, so the opened child is
                        // closed in both cases.
                        BusinessItem.CloseItemIfOpen(childAppointment);
                    }
                }
            }
        }

        /// <summary>
        /// Attendee appointments are rejected. A saved appointment whose master id points to
        /// another item is rejected too, while an unsaved one (ID 0) or one that is its own master
        /// passes.
        /// </summary>
        private void AssertMasterAppointment(Appointment appointment)
        {
            if (appointment.IsAttendeeAppointment)
            {
                throw new InvalidOperationException("Attendees cannot be changed from an attendee appointment");
            }
            if (appointment.ID != 0 && appointment.GetMasterItemID() != 0 && appointment.GetMasterItemID() != appointment.ID)
            {
                throw new InvalidOperationException($"An appointment is not an attendee appointment but has id {appointment.ID} different from master appointment {appointment.GetMasterItemID()}");
            }
        }
    }
}
