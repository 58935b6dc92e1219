/*
 * Works out, for one item event, which followers have become assigned or unassigned through the
 * item's assignment fields, and sends each of them a notification. The subscription map is passed
 * in by the caller, keyed by object type, then by field name, then by user id with the
 * subscription id as value. New field values produce assignment notifications. Values under the
 * "Original_" prefixed field names produce unassignment notifications, or deleted notifications
 * when the event reports ItemDeleted. Restore events and recycle-bin deletions end after the
 * assignment pass.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;

using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;

using Nortavex;
using Nortavex.Business.Common.ItemFollowing;
using Nortavex.ObjectModel;

using Constants = Nortavex.Business.Constants;

namespace Nortavex.Business.Service.ItemFollowing
{
    internal class NotifyOnAssignedItemProcessor : IEventProcessor
    {
        protected readonly IItemSubscriptionBuilderProvider provider;

        private readonly Portal portal;

        public NotifyOnAssignedItemProcessor(
            IItemSubscriptionBuilderProvider provider,
            Portal portal)
        {
            this.provider = provider;
            this.portal = portal;
        }

        /// <summary>
        /// Returns at once when the item's type has no assignment subscriptions.
        /// </summary>
        public void ProcessItemEvent(ConcurrentDictionary<long, ConcurrentDictionary<string, ConcurrentDictionary<long, long>>> assignmentEventSubscriptions, ItemEventArgs eventArgs)
        {
            if (!assignmentEventSubscriptions.TryGetValue(eventArgs.ItemId.Boid, out ConcurrentDictionary<string, ConcurrentDictionary<long, long>> assignmentkeyEventSubscriptions))
            {
                return;
            }

            // Within one pass a user is notified at most once, even if they appear in several
            // subscribed fields.
            var notifiedUsers = new HashSet<long>();
            foreach (var fieldAssignmentSubscription in assignmentkeyEventSubscriptions)
            {
                if (eventArgs.ContainsKey(fieldAssignmentSubscription.Key))
                {
                    long userId = 0;
                    // The user who made the change is never notified.
                    if (eventArgs.TryGetValueAsInt64(fieldAssignmentSubscription.Key, ref userId) && eventArgs.UserId != userId && !notifiedUsers.Contains(userId))
                    {
                        // A user is notified only if they subscribed on this particular field;
                        // being assigned through an unsubscribed field sends nothing.
                        if (fieldAssignmentSubscription.Value.TryGetValue(userId, out long subscriptionId))
                        {
                            SendItemAssignmentNotification(eventArgs, userId, subscriptionId);

                            notifiedUsers.Add(userId);
                        }
                    }
                }
            }

            long assignedToEmployeeBefore = 0;
            long assignedToGroupBefore = 0;
            long objectDeleted;

            // The values read into these locals are not used afterwards. Only whether the
            // ItemRestored or ItemDeletedFromRecycleBin key is present matters, and either one
            // ends processing before the unassignment pass.
            if (eventArgs.TryGetValueAsInt64("ItemRestored", ref assignedToEmployeeBefore))
            {
                return;
            }

            if (eventArgs.TryGetValueAsInt64("ItemDeletedFromRecycleBin", ref assignedToGroupBefore))
            {
                return;
            }

            objectDeleted = 0;
            // objectDeleted stays 0 when the key is absent, which selects the unassignment
            // notification below.
            eventArgs.TryGetValueAsInt64("ItemDeleted", ref objectDeleted);

            // The set is reset so a user who was just notified of an assignment can still be told
            // about an unassignment. For example, user 12 as the new value of one field and the
            // Original_ value of another gets both notifications.
            notifiedUsers = new HashSet<long>();
            foreach (var fieldAssignmentSubscription in assignmentkeyEventSubscriptions)
            {
                // The "Original_" prefix is the key under which the event carries a field's
                // previous value.
                var fieldName = "Original_" + fieldAssignmentSubscription.Key;
                if (eventArgs.ContainsKey(fieldName))
                {
                    long userId = 0;
                    if (eventArgs.TryGetValueAsInt64(fieldName, ref userId) && eventArgs.UserId != userId && !notifiedUsers.Contains(userId))
                    {
                        if (fieldAssignmentSubscription.Value.TryGetValue(userId, out long subscriptionId))
                        {
                            if (objectDeleted == 0)
                            {
                                SendItemUnassignmentNotification(eventArgs, userId, subscriptionId);
                            }
                            else
                            {
                                SendAssignedItemDeletedNotification(eventArgs, userId, subscriptionId);
                            }

                            notifiedUsers.Add(userId);
                        }
                    }
                }
            }
        }

        private void SendItemAssignmentNotification(ItemEventArgs e, long userId, long subscriptionId)
        {
            var title = new LocalizableMessage("ItemAssignmentNotificationSubject", "You have been assigned to [{Object:medium}]");
            title.SetId("Object", e.ItemId.Boid);
            var text = GetItemAssignmentNotificationText(e);
            SendNotification(e.ItemId, userId, title, text, subscriptionId);
        }

        private void SendAssignedItemDeletedNotification(ItemEventArgs e, long userId, long subscriptionId)
        {
            var title = new LocalizableMessage("AssignedItemDeletedNotificationSubject", "Item [{Object:medium}] assigned to you was deleted");
            title.SetId("Object", e.ItemId.Boid);
            var text = GetAssignedItemDeletedNotificationText(e);
            SendNotification(e.ItemId, userId, title, text, subscriptionId);
        }

        private void SendItemUnassignmentNotification(ItemEventArgs e, long userId, long subscriptionId)
        {
            var title = new LocalizableMessage("ItemUnassignmentNotificationSubject", "You have been unassigned from [{Object:medium}]");
            title.SetId("Object", e.ItemId.Boid);
            var text = GetItemUnassignmentNotificationText(e);
            SendNotification(e.ItemId, userId, title, text, subscriptionId);
        }

        private void SendNotification(
            ItemUniqueId itemId,
            long userId,
            LocalizableMessage title,
            LocalizableMessage text,
            long subscriptionId)
        {
            // Every notification from this class is linked to an ItemAssignmentSubscription item
            // and addressed to the user as an Employee item.
            var notificationService = ContainerFactory.GetItem<INotificationService>();
            var parameters = new NotificationParameters(
                itemId,
                title,
                text,
                Constants.Common.Dimensions.UserNotificationTypeSystem.Id,
                "System",
                new ItemUniqueId(subscriptionId, Constants.Common.Objects.ItemAssignmentSubscription.Id));
            notificationService.TryCreateNotification(new ItemUniqueId(userId, Constants.Organization.Objects.Employee.Id), parameters);
        }

        /// <summary>
        /// Throws ArgumentException naming the type when no builder exists. Nothing in this class
        /// catches it, so it reaches the caller of ProcessItemEvent.
        /// </summary>
        protected virtual IItemSubscriptionBuilder GetNotificationBuilder(long boid)
        {
            return provider.GetItemSubscriptionBuilder(boid)
                ?? throw new ArgumentException("boid:" + portal.Cache.GetItemTextMedium(boid));
        }

        private LocalizableMessage GetItemAssignmentNotificationText(ItemEventArgs e)
        {
            return GetNotificationBuilder(e.ItemId.Boid).BuildItemAssignmentNotificationText(e).Message;
        }

        private LocalizableMessage GetAssignedItemDeletedNotificationText(ItemEventArgs e)
        {
            return GetNotificationBuilder(e.ItemId.Boid).BuildAssignedItemDeletedNotificationText(e).Message;
        }

        private LocalizableMessage GetItemUnassignmentNotificationText(ItemEventArgs e)
        {
            return GetNotificationBuilder(e.ItemId.Boid).BuildItemUnassignmentNotificationText(e).Message;
        }
    }
}
