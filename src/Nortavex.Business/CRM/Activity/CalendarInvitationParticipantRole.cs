/*
 * The role of a participant in a calendar invitation, including chair.
 */
namespace Nortavex.Business.CRM.Activity
{
    public enum CalendarInvitationParticipantRole
    {
        RequiredParticipant,
        OptionalParticipant,
        NonParticipant,
        Chair
    }
}
