/*
 * Finds the attendee record that a calendar invitation or reply uid refers to, returning an
 * AppointmentAttendee or null. Each lookup first parses the uid with the portal GUID. A parsed uid
 * loads the attendees of its master, then matches by attendee id, employee or email. The employee
 * lookups fall back to SQL queries on the stored calendar uid when the uid does not parse; the
 * appointment lookup also falls back when no attendee belongs to the employee. All SQL reads go
 * through GetTableNoCacheUpdate. An attendee id that belongs to another employee is traced and
 * thrown as a LocalizableException.
 */
using System;
using System.Web.Caching;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.BW2Client.Extensions;
using OblaTec.BW2Browser;
using System.Linq;
using Nortavex.ObjectModel;

using static OblaTec.BW2Global.BW2GlobalModule;
using System.Diagnostics;
using Nortavex.Diagnostics.Extensions;
using static Nortavex.Business.Constants.Activities.Objects;

namespace Nortavex.Business.CRM.Activity.Appointments {
	#nullable enable
    public class AppointmentFinderService {
        /// <summary>
        /// Shares the source name used by AppointmentCommandExecutor, so errors and warnings from
        /// both classes go to the same trace output.
        /// </summary>
        static readonly TraceSource trace = new TraceSource("Connectivity.Calendar");

        private readonly Portal portal;

        public AppointmentFinderService(Portal portal) {
            this.portal = portal;
        }

        /// <summary>
        /// Returns null when the uid does not parse or carries no attendee appointment id.
        /// </summary>
        public AppointmentAttendee? FindAttendeeByCalendarUid(string calMailAppointmentUid) {
            var calendarUid = CalendarUid.Parse(portal.GUID, calMailAppointmentUid);
            if (calendarUid == null) {
                return null;
            }
            // A uid with no attendee id names only the master appointment, so there is no row to
            // look up here.
            if (calendarUid.AttendeeAppointmentId == 0) {
                return null;
            }

            // The first part matches external participants, the second internal attendees' own
            // appointments; at most one should match the given id.
            var query = $@"SELECT ItemRelation_ID, ItemRelation_BOID, Item_ID, Item_BOID, CalendarActivity_InvitationStatus_Dimension_ID, CalendarActivity_InvitationEmail
FROM terpItemsRelations
LEFT JOIN tbw2Items ON Item_ID = ItemRelation_Second_Item_ID
JOIN twofCalendarActivities ON CalendarActivity_ID = ItemRelation_ID
WHERE ItemRelation_ID = {calendarUid.AttendeeAppointmentId}
AND ItemRelation_BOID = {AppointmentExternalParticipant.Id}

UNION 

SELECT Activity_ID,  Activity_BOID, Activity_AssignedTo_Personnel_ID, Personnel_BOID, CalendarActivity_InvitationStatus_Dimension_ID, CalendarActivity_InvitationEmail
FROM terpActivities
JOIN terpPersonnels ON Personnel_ID = Activity_AssignedTo_Personnel_ID
JOIN twofCalendarActivities ON CalendarActivity_ID = Activity_ID
WHERE Activity_ID = {calendarUid.AttendeeAppointmentId}
AND Activity_BOID = {Constants.Activities.Objects.Appointment.Id}";

            // The master id comes from the parsed uid, not the row. UniqueId is the relation or
            // activity id, and the related item is the relation's second item or the assigned
            // employee.
            var attendees = portal.GetTableNoCacheUpdate(query).GetTableRows().Select(r =>
                new AppointmentAttendee(
                    new ItemUniqueId(r.AsInt64("ItemRelation_ID"), r.AsInt64("ItemRelation_BOID")),
                    new ItemUniqueId(calendarUid.MasterAppointmentId, Constants.Activities.Objects.Appointment.Id),
                    new ItemUniqueId(r.AsInt64("Item_ID"), r.AsInt64("Item_BOID")),
                    r.AsString("CalendarActivity_InvitationEmail"),
                    r.AsInt64("CalendarActivity_InvitationStatus_Dimension_ID")
                ));

            // SingleOrDefault throws if both parts of the union return a row.
            return attendees.SingleOrDefault();
        }

        /// <summary>
        /// Prefers the attendee id in the uid and rejects it when it belongs to another employee;
        /// otherwise matches by employee, then falls back to a lookup by calendar uid.
        /// </summary>
        public AppointmentAttendee? FindAppointmentByEmployeeId(long employeeId, string calMailAppointmentUid) {
            var calendarUid = CalendarUid.Parse(portal.GUID, calMailAppointmentUid);
            if(calendarUid != null) {
                // The uid's master id selects the appointment whose full attendee list is
                // searched.
                var allAttendees = Appointment.LoadAllAttendees(portal, calendarUid.MasterAppointmentId);

                if (calendarUid.AttendeeAppointmentId != 0) {
                    // SingleOrDefault throws if several attendees share the id.
                    var attendee = allAttendees.SingleOrDefault(x => x.UniqueId.Id == calendarUid.AttendeeAppointmentId);

                    if (attendee != null && attendee.RelatedItemUniqueId.Id != employeeId) {

                        var exception = new LocalizableException("UnexpectedAppointmentAttendee", "Can not accept invitation. This invitation is intended for [{employeeId:medium}].");
                        exception.LocalizableMessage.SetId("employeeId", employeeId);

                        trace.Error(exception, $"Attendee found for {calMailAppointmentUid} has related item {attendee.RelatedItemUniqueId}. Expecting employee {employeeId}");
                        throw exception;
                    }

                    // Null when no attendee has the uid's id. This path never falls back to the
                    // employee match or the SQL lookup.
                    return attendee;
                }

                // Throws if the employee appears as more than one attendee of the master.
                var relatedAttendee = allAttendees.SingleOrDefault(x => x.RelatedItemUniqueId.Id == employeeId);
                if(relatedAttendee != null) {
                    return relatedAttendee;
                }
            }

            // Reached when the uid does not parse or no attendee belongs to the employee.
            return this.FindAppointmentByCalendarUid(employeeId, calMailAppointmentUid);
        }

        /// <summary>
        /// Same rules as FindAppointmentByEmployeeId for recurrences, except a parsed uid never
        /// falls back to the calendar-uid lookup.
        /// </summary>
        public AppointmentAttendee? FindRecurrenceByEmployeeId(long employeeId, string calMailAppointmentUid) {
            var calendarUid = CalendarUid.Parse(portal.GUID, calMailAppointmentUid);
            if (calendarUid != null) {
                // Attendees come from the recurrence loader, so the ids matched are recurrence ids
                // rather than appointment ids.
                var allAttendees = RecurrenceAppointment.LoadAttendees(portal, calendarUid.MasterAppointmentId);

                if (calendarUid.AttendeeAppointmentId != 0) {
                    var attendee = allAttendees.SingleOrDefault(x => x.UniqueId.Id == calendarUid.AttendeeAppointmentId);

                    if (attendee != null && attendee.RelatedItemUniqueId.Id != employeeId) {

                        var exception = new LocalizableException("UnexpectedAppointmentAttendee", "Can not accept invitation. This invitation is intended for [{employeeId:medium}].");
                        exception.LocalizableMessage.SetId("employeeId", employeeId);

                        trace.Error(exception, $"Attendee found for {calMailAppointmentUid} has related item {attendee.RelatedItemUniqueId}. Expecting employee {employeeId}");
                        throw exception;
                    }

                    return attendee;
                }

                // Null when the employee is not an attendee. SingleOrDefault throws if the
                // employee appears more than once.
                return allAttendees.SingleOrDefault(x => x.RelatedItemUniqueId.Id == employeeId);
            }

            return this.FindRecurrenceByCalendarUid(employeeId, calMailAppointmentUid);
        }

        /// <summary>
        /// With an attendee id in the uid the email is ignored; otherwise the match is on the
        /// trimmed email, ignoring case, and throws if it is ambiguous.
        /// </summary>
        public AppointmentAttendee? FindAttendeeByReply(string email, string calMailAppointmentUid) {
            var calendarUid = CalendarUid.Parse(portal.GUID, calMailAppointmentUid);
            // Only the incoming address is trimmed; stored emails are compared as they are. A null
            // email stays null and matches attendees whose Email is null.
            email = email?.Trim();
            if (calendarUid != null) {
                var allAttendees = Appointment.LoadAllAttendees(portal, calendarUid.MasterAppointmentId);

                if (calendarUid.AttendeeAppointmentId != 0) {
                    return allAttendees.SingleOrDefault(x => x.UniqueId.Id == calendarUid.AttendeeAppointmentId);
                }

                return allAttendees.SingleOrDefault(x => string.Equals(x.Email, email, StringComparison.InvariantCultureIgnoreCase));
            }

            // An unparsed uid gives null here. Unlike the employee lookups, there is no query by
            // the stored calendar uid.
            return null;
        }

        /// <summary>
        /// Finds the employee's appointment for the uid in use, skipping recycled ones; when
        /// several match, the first row is used and a warning is logged.
        /// </summary>
        AppointmentAttendee? FindAppointmentByCalendarUid(long employeeId, string calMailAppointmentUid) {
            // An empty or null uid returns before any query is built.
            if (string.IsNullOrEmpty(calMailAppointmentUid)) {
                return null;
            }

            // The uid is passed through CDBStr and the employee id is a long, so both enter the
            // SQL as literals. Filtering on the assigned employee returns only that employee's own
            // copy of the appointment.
            var query = $@"SELECT Activity_ID, Activity_Master_Activity_ID, CalendarActivity_InvitationStatus_Dimension_ID, CalendarActivity_InvitationEmail
FROM terpActivities
JOIN twofCalendarActivities ON CalendarActivity_ID = Activity_ID
WHERE CalendarActivity_CalendarUID = {CDBStr(calMailAppointmentUid)}
AND Activity_AssignedTo_Personnel_ID = {employeeId}
AND Activity_BOID = {Constants.Activities.Objects.Appointment.Id}
AND Activity_RecycleBin = 0";
            var table = portal.GetTableNoCacheUpdate(query);
            if (table.RowCount == 0) {
                return null;
            }

            // The query has no ORDER BY, so which row comes first when there are duplicates is up
            // to the database.
            if (table.RowCount > 1) {
                trace.Warning("Multiple invitations have been found for a master appointment. Calendar mail uid "+calMailAppointmentUid);
            }

            var id = table.GetValueAsInt64(0, "Activity_ID");
            var masterId = table.GetValueAsInt64(0, "Activity_Master_Activity_ID");

            // A master id of 0 means the row is itself the master. For example, Activity_ID 500
            // with master 0 gives master 500, while master 120 gives 120. The employee's BOID is
            // looked up from the portal rather than read from the query.
            return new AppointmentAttendee(
                new ItemUniqueId(id, Constants.Activities.Objects.Appointment.Id),
                new ItemUniqueId(masterId != 0 ? masterId : id, Constants.Activities.Objects.Appointment.Id),
                new ItemUniqueId(employeeId, portal.GetItemBOID(employeeId)),
                table.GetValueAsString(0, "CalendarActivity_InvitationEmail"),
                table.GetValueAsInt64(0, "CalendarActivity_InvitationStatus_Dimension_ID"));
        }

        /// <summary>
        /// Recurrence counterpart of FindAppointmentByCalendarUid; a recurrence with no master is
        /// its own master.
        /// </summary>
        public AppointmentAttendee? FindRecurrenceByCalendarUid(long employeeId, string calMailAppointmentUid) {
            if (string.IsNullOrEmpty(calMailAppointmentUid)) {
                return null;
            }

            // Unlike the appointment query, this one has no recycle-bin condition, so the lookup
            // also returns recycled recurrences.
            var query = $@"SELECT Recurrence_ID, Recurrence_Master_Recurrence_ID, Recurrence_InvitationStatus_Dimension_ID, Recurrence_InvitationEmail
FROM terpRecurrences
WHERE Recurrence_CalendarUID = {CDBStr(calMailAppointmentUid)}
AND Recurrence_Personnel_ID = {employeeId}
AND Recurrence_BOID = {AppointmentRecurrence.Id}";

            var table = portal.GetTableNoCacheUpdate(query);
            if (table.RowCount == 0) {
                return null;
            }

            if (table.RowCount > 1) {
                trace.Warning("Multiple invitations have been found for a master recurrence. Calendar mail uid " + calMailAppointmentUid);
            }

            var id = table.GetValueAsInt64(0, "Recurrence_ID");
            var masterId = table.GetValueAsInt64(0, "Recurrence_Master_Recurrence_ID");

            // Both the attendee id and the master id carry the recurrence BOID, not the
            // appointment BOID.
            return new AppointmentAttendee(
                new ItemUniqueId(id, AppointmentRecurrence.Id),
                new ItemUniqueId(masterId != 0 ? masterId : id, AppointmentRecurrence.Id),
                new ItemUniqueId(employeeId, portal.GetItemBOID(employeeId)),
                table.GetValueAsString(0, "Recurrence_InvitationEmail"),
                table.GetValueAsInt64(0, "Recurrence_InvitationStatus_Dimension_ID"));
        }
    }
}
