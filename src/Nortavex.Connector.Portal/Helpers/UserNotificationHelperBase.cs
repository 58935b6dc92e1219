/*
 * Template for user notifications about sync problems: subclasses supply the localized subject,
 * the details and the history caption key, while the base class decides who is notified and
 * records a replication warning in the item's action history. Import and export notifications go
 * to one recipient and add a history entry only when the item id is non-zero. The item-locked path
 * notifies the user holding the lock and, when that is a different user, the recipient as well.
 * Adding and deleting history entries both pass GetReplicationWarningHistoryCaptionKey, so a
 * subclass should return the same key each time.
 */
using JetBrains.Annotations;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using static Nortavex.Business.Constants;
using Nortavex.Connector.Portal.Models;
using Nortavex.ObjectModel;

namespace Nortavex.Connector.Portal.Helpers
{
    public abstract class UserNotificationHelperBase
    {
        public abstract string GetReplicationWarningHistoryCaptionKey();

        [NotNull]
        public abstract LocalizableMessage GetImportNotificationSubject(string subject);

        [NotNull]
        public abstract LocalizableMessage GetImportNotificationDetails(string reason);

        [NotNull]
        public abstract LocalizableMessage GetExportNotificationSubject(string subject);

        [NotNull]
        public abstract LocalizableMessage GetExportNotificationDetails(string reason);

        [NotNull]
        public abstract LocalizableMessage GetCreateLockedNotificationSubject(string subject);

        [NotNull]
        public abstract LocalizableMessage GetCreateLockedNotificationDetails(long userId, long blockingUserId);

        public void CreateImportNotification([NotNull] IPortalStorage storage, [CanBeNull] ItemSyncStateBase itemSyncState, [NotNull] ItemUniqueId recipient, [CanBeNull] string subject, [CanBeNull] string reason)
        {
            // A null sync state gives item id and boid 0, and a null subject or reason becomes an
            // empty string, so the abstract getters never receive null here.
            storage.CreateNotification(recipient,
                itemSyncState?.ItemId ?? 0, 
                itemSyncState?.ItemBoid ?? 0,
                GetImportNotificationSubject(subject ?? string.Empty),
                GetImportNotificationDetails(reason ?? string.Empty));

            // An item id of 0 means there is no item, so no history entry is written.
            if (itemSyncState != null && itemSyncState.ItemId != 0)
            {
                AddActionHistoryEntry(itemSyncState.ItemId, storage);
            }
        }

        public void CreateExportNotification([NotNull] PortalStorage storage, [NotNull] PortalActivityItem portalItem, [NotNull] ItemUniqueId recipient, [CanBeNull] string reason)
        {
            // Unlike the import path, the subject and reason are passed on without replacing null,
            // so subclass getters may receive null here.
            storage.CreateNotification(recipient,
                portalItem.Id, portalItem.Boid, GetExportNotificationSubject(portalItem.Subject), GetExportNotificationDetails(reason));

            if (portalItem.Id != 0)
            {
                AddActionHistoryEntry(portalItem.Id, storage);
            }
        }

        /// <summary>
        /// Create optional notifications for user about item locked and which user is currently locked it
        /// </summary>
        public void CreateItemLockedNotifications([NotNull] IPortalStorage storage, [NotNull] ItemSyncStateBase itemSyncState, [NotNull] ItemUniqueId recipient, [CanBeNull] string subject)
        {
            // A blocking user id of 0 means nobody holds the lock, so no notification is created.
            var blockingUserId = storage.GetBlockingUserId(itemSyncState.ItemId);

            if (blockingUserId == 0)
            {
                return;
            }

            var notificationSubject = GetCreateLockedNotificationSubject(subject ?? string.Empty);
            // One subject and one details message, built from the recipient and the lock holder,
            // are shared by both notifications below.
            var notificationDetails = GetCreateLockedNotificationDetails(recipient.Id, blockingUserId);

            // The lock holder is addressed as an Employee item built from the blocking user id.
            storage.CreateNotification(new ItemUniqueId(blockingUserId, Organization.Objects.Employee.Id),
                itemSyncState?.ItemId ?? 0, itemSyncState?.ItemBoid ?? 0, notificationSubject, notificationDetails);

            // When the recipient is the lock holder, the second notification is skipped so the
            // same user is not notified twice.
            if (recipient.Id != blockingUserId)
            {
                storage.CreateNotification(recipient, itemSyncState?.ItemId ?? 0, itemSyncState?.ItemBoid ?? 0, notificationSubject, notificationDetails);
            }
        }

        private void AddActionHistoryEntry(long itemId, [NotNull] IPortalStorage storage)
        {
            storage.AddSingleActionHistoryEntry(itemId, GetReplicationWarningHistoryCaptionKey());
        }

        public void DeleteActionHistoryEntry(long itemId, [NotNull] PortalStorage storage)
        {
            // Counterpart of AddActionHistoryEntry; it removes the entry stored under the same
            // caption key, but takes the concrete PortalStorage.
            storage.DeleteActionHistoryEntry(itemId, GetReplicationWarningHistoryCaptionKey());
        }
    }
}
