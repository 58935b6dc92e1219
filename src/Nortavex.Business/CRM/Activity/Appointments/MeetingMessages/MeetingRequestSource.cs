/*
 * Adds the invitation method, optional remarks and whether the request is an update to the shared
 * meeting data.
 */
using Nortavex.Business.CRM.Activity;

namespace Nortavex.Business.CRM.Activity.Appointments.MeetingMessages
{
    public class MeetingRequestSource : MeetingMessageSource
    {
        public CalendarInvitationMethod CalendarInvitationMethod { get; set; }
        public string Remarks { get; set; }
        public bool IsUpdate { get; set; }
    }
}
