/*
 * Counts task activities that the user delegated. The base count uses the task group member ids
 * and no team ids. An item event counts only if the base check passes and the item was assigned
 * from the user.
 */
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;

namespace Nortavex.Business.Common
{
    public class DelegatedTasksCountInfo : ActivityCountInfo
    {
        public DelegatedTasksCountInfo(string sql, long userId)
            : base(sql, Constants.Activities.Groups.Tasks.MemberIds,
                userId, Enumerable.Empty<long>())
        {
        }

        public override bool DoesHandleItemEvent(ItemEventArgs e)
        {
            if (!base.DoesHandleItemEvent(e))
            {
                return false;
            }

            return IsAssignedFromUser(e);
        }
    }
}
