/*
 * Counts task activities assigned to the user. The base count uses the task group member ids and
 * no team ids. An item event counts only when the base check passes and the item is assigned to
 * the user.
 */
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;

namespace Nortavex.Business.Common
{
    public class TasksCountInfo : ActivityCountInfo
    {
        public TasksCountInfo(string sql, long userId)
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

            return IsAssignedToUser(e);
        }
    }
}
