/*
 * The response status of an invitation participant, including not yet answered.
 */
namespace Nortavex.Business.CRM.Activity
{
    public enum CalendarInvitationParticipantStatus
    {
        Accepted,
        Declined,
        Tentative,
        NeedsAction
    }
}
