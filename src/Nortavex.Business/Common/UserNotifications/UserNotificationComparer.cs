/*
 * Treats two notifications as the same when their type, subject, text, item id and source item id
 * all match, ignoring their repository Id, so freshly built notifications can be matched against
 * stored ones.
 */
using System.Collections.Generic;

namespace Nortavex.Business.Common.UserNotifications
{
    internal class UserNotificationComparer : EqualityComparer<UserNotificationInfo>
    {
        public override bool Equals(UserNotificationInfo x, UserNotificationInfo y)
        {
            return
                x.TypeId == y.TypeId &&
                x.Subject == y.Subject &&
                x.Text == y.Text &&
                x.ItemId == y.ItemId &&
                x.SourceItemId == y.SourceItemId;
        }

        /// <summary>
        /// The hash combines the same five fields that Equals compares, so equal notifications
        /// always get equal hashes.
        /// </summary>
        public override int GetHashCode(UserNotificationInfo obj)
        {
            return
                obj.TypeId.GetHashCode() ^
                (obj.Subject?.GetHashCode() ?? 0) ^
                (obj.Text?.GetHashCode() ?? 0) ^
                (obj.ItemId?.GetHashCode() ?? 0) ^
                (obj.SourceItemId?.GetHashCode() ?? 0);
        }
    }
}
