/*
 * The status of a calendar meeting: confirmed, tentative or cancelled.
 */
namespace Nortavex.Business.CRM.Activity
{
    public enum CalendarInvitationMeetingStatus
    {
        Confirmed,
        Tentative,
        Cancelled
    }
}
