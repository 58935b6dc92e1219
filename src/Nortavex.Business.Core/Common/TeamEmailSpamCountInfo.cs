/*
 * Counts spam emails for the user's teams. It passes the team ids to the base count and limits
 * that count to the spam email object id.
 */
using OblaTec.BW2Browser;
using System.Collections.Generic;

namespace Nortavex.Business.Common
{
    public class TeamEmailSpamCountInfo : ActivityCountInfo
    {
        public TeamEmailSpamCountInfo(string sql, long userId, IEnumerable<long> teamIds) :
            base(sql, new[] { Constants.Activities.Objects.SpamEmail.Id }, userId, teamIds)
        {
        }

        public override bool DoesHandleItemEvent(ItemEventArgs e)
        {
            if (!base.DoesHandleItemEvent(e))
            {
                return false;
            }

            // An event counts when the email is assigned to one of the user's teams, or to any
            // team and is public. In both cases HasStatus must also accept the inbox and
            // inbox-completed status ids.
            return (IsAssignedToUserTeam(e)
                    || (IsAssignedToAnyTeam(e) && IsPublic(e)))
                   && HasStatus(e, Constants.Activities.Dimensions.EmailStatusInbox.Id,
                       Constants.Activities.Dimensions.EmailStatusInboxCompleted.Id);
        }
    }
}
