/*
 * The kind of calendar invitation message: request, reply or cancel.
 */
namespace Nortavex.Business.CRM.Activity
{
    public enum CalendarInvitationMethod
    {
        Request,
        Reply,
        Cancel
    }
}
