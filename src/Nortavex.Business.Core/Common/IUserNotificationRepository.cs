/*
 * Declares async storage for user notifications. It reads active notifications for a user by type
 * ids or by notification id, and creates one for a recipient with or without a caller's DBScript.
 * It also closes a notification or marks it shown by id.
 */
using OblaTec.BW2Browser.Database;
using Nortavex.ObjectModel;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Nortavex.Business.Common
{
    public interface IUserNotificationRepository
    {
        Task<IEnumerable<UserNotificationInfo>> GetActiveNotificationsByType(long userId, IEnumerable<long> typeIds);

        Task<UserNotificationInfo> GetActiveNotification(long userId, long notificationId);

        Task<ItemUniqueId> Create(UserNotificationInfo info, ItemUniqueId recipient);

        Task<ItemUniqueId> Create(DBScript dbs, UserNotificationInfo info, ItemUniqueId recipient);

        Task Close(long notificationId);

        Task SetShown(long notificationId);
    }
}
