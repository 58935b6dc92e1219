/*
 * Adds the replying attendee, their reply status and an optional custom text to the shared meeting
 * data.
 */
using Nortavex.Business.CRM.Activity;

namespace Nortavex.Business.CRM.Activity.Appointments.MeetingMessages
{
    public class MeetingResponseSource : MeetingMessageSource
    {
        public AppointmentAttendee Attendee { get; set; }
        public CalendarInvitationParticipantStatus Status { get; set; }
        public string CustomText { get; set; }
    }
}
