/*
 * Declares how appointment attendee events are queued. Each method adds work for a created,
 * updated or deleted appointment, or for one attendee's changed response, to a DBScript supplied
 * by the caller.
 */
using System.Collections.Generic;

using OblaTec.BW2Browser.Database;

using Nortavex.Business.CRM.Activity.Appointments.MeetingMessages;

namespace Nortavex.Business.CRM.Activity.Appointments.AttendeeEvents
{
    public interface IAppointmentAttendeeEventService
    {
        void QueueAppointmentCreatedToDBScript(
            DBScript dbs,
            IAppointmentAttendeeEventSource appointment,
            IReadOnlyList<AppointmentAttendee> attendees);

        /// <summary>
        /// Also receives the original attendee list, so an implementation can compare the attendees
        /// before and after the update.
        /// </summary>
        void QueueAppointmentUpdatedToDBScript(
            DBScript dbs,
            IAppointmentAttendeeEventSource appointment,
            IReadOnlyList<AppointmentAttendee> attendees,
            IReadOnlyList<AppointmentAttendee> originalAttendees);

        void QueueAppointmentDeletedToDBScript(
            DBScript dbs,
            IAppointmentAttendeeEventSource appointment,
            IReadOnlyList<AppointmentAttendee> attendees);

        /// <summary>
        /// Covers a single attendee's response, carrying a participant status and custom text.
        /// </summary>
        void QueueAppointmentInvitationStatusUpdatedToDBScript(
            DBScript dbs,
            IAppointmentAttendeeEventSource appointment,
            AppointmentAttendee attendee,
            CalendarInvitationParticipantStatus invitationStatus,
            string customText);
    }
}
