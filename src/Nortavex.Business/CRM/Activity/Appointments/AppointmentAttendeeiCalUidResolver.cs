/*
 * Works out the iCalendar UID for an attendee item as a CalendarUid built from the portal's GUID,
 * a master id and an own id. The public methods differ only in which pair of ids they pass. The
 * occurrence case first looks up the attendee's series in the database. Each method throws when
 * the attendee's master or own unique id is empty.
 */
using System;
using System.Linq;
using OblaTec.BW2Browser;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.CRM.Activity;
using Nortavex.ObjectModel;

namespace Nortavex.Business.CRM.Activity.Appointments
{
    public class AppointmentAttendeeiCalUidResolver :
        IAppointmentAttendeeiCalUidResolver
    {
        private readonly Portal portal;

        public AppointmentAttendeeiCalUidResolver(Portal portal)
        {
            this.portal = portal;
        }

        /// <summary>
        /// The UID by the kind of item the attendee stands on: a series attendee's own, an
        /// occurrence's that of its series attendee, a single appointment's own.
        /// </summary>
        public string GetAttendeeICalUId(AppointmentAttendee attendee)
        {
            AssertAttendeeNotEmpty(attendee);
            if (attendee.UniqueId.Boid == Constants.Activities.Objects.AppointmentRecurrence.Id)
            {
                return this.GetRecurrenceAttendeeICalUId(attendee);
            }
            // Any other attendee is checked for a linked series. A non-zero recurrence id leads to
            // the occurrence UID; zero leads to the single-appointment UID.
            return this.GetRecurrenceAttendee(attendee).UniqueId.Id != Constants.Missing.Int64ZeroValue
                ? this.GetOccurrenceAttendeeICalUId(attendee)
                : this.GetSingleAppointmentAttendeeICalUId(attendee);
        }

        public string GetOccurrenceAttendeeICalUId(AppointmentAttendee occurrenceAttendee)
        {
            AssertAttendeeNotEmpty(occurrenceAttendee);
            // The ids come from the series and its master series, not from the occurrence, so all
            // occurrences in one attendee's series share one UID.
            var recurrence = this.GetRecurrenceAttendee(occurrenceAttendee);
            return new CalendarUid(this.portal.GUID, recurrence.MasterUniqueId.Id, recurrence.UniqueId.Id).ToString();
        }

        public string GetRecurrenceAttendeeICalUId(AppointmentAttendee recurrenceAttendee)
        {
            AssertAttendeeNotEmpty(recurrenceAttendee);
            return new CalendarUid(this.portal.GUID, recurrenceAttendee.MasterUniqueId.Id, recurrenceAttendee.UniqueId.Id).ToString();
        }

        public string GetSingleAppointmentAttendeeICalUId(AppointmentAttendee appointmentAttendee)
        {
            AssertAttendeeNotEmpty(appointmentAttendee);
            return new CalendarUid(this.portal.GUID, appointmentAttendee.MasterUniqueId.Id, appointmentAttendee.UniqueId.Id).ToString();
        }

        private static void AssertAttendeeNotEmpty(AppointmentAttendee attendee)
        {
            if (attendee.MasterUniqueId.IsEmpty || attendee.UniqueId.IsEmpty)
            {
                throw new ArgumentException("ICalUid requires a master and attendee unique id");
            }
        }

        /// <summary>
        /// An appointment item's own id is looked up; for any other kind of item, its master's id
        /// is used. The returned attendee carries the recurrence as UniqueId and the master
        /// recurrence as MasterUniqueId, with related item, email and status copied unchanged.
        /// </summary>
        private AppointmentAttendee GetRecurrenceAttendee(AppointmentAttendee appointmentAttendee)
        {
            var recurrenceId = appointmentAttendee.UniqueId.Boid == Constants.Activities.Objects.Appointment.Id
                ? appointmentAttendee.UniqueId.Id
                : appointmentAttendee.MasterUniqueId.Id;

            var query = $@"SELECT Recurrence_ID, Recurrence_Master_Recurrence_ID
FROM terpActivities
LEFT JOIN terpRecurrences ON Recurrence_ID = Activity_Recurrence_ID
WHERE Activity_ID = {recurrenceId}";

            // Single throws unless exactly one activity row matches the id.
            var result = this.portal.GetTable(query).GetTableRows().Select(r =>
                {
                    var recurrency = new ItemUniqueId(Convert.ToInt64(r["Recurrence_ID"]), Constants.Activities.Objects.AppointmentRecurrence.Id);
                    var masterRecurrency = new ItemUniqueId(Convert.ToInt64(r["Recurrence_Master_Recurrence_ID"]), Constants.Activities.Objects.AppointmentRecurrence.Id);
                    return new AppointmentAttendee(recurrency, masterRecurrency, appointmentAttendee.RelatedItemUniqueId, appointmentAttendee.Email, appointmentAttendee.InvitationStatusId);
                }).Single();

            return result;
        }
    }
}
