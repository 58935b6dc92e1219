/*
 * Keeps an in-memory index of users' item-assignment subscriptions. When an item of a subscribed
 * business object type changes, each subscribed assignee is made to follow the item and the
 * previous assignee is made to unfollow it. The index maps business object ID to property name to
 * user ID to subscription ID. InitSubscriptions fills it from the database, and events on the
 * subscription object itself add or remove entries. Other item events pass through the registered
 * event processors together with the index.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using Application = OblaTec.BW2Browser.Application;
using Nortavex.Business.Common.ItemFollowing;
using Nortavex.BW2Client.Extensions;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Business.Service.ItemFollowing
{
    public class ItemAssignmentEventListenerService : SubscriptionEventListenerServiceBase
    {
        /// <summary>
        /// Nested index: business object ID → property name → user ID → subscription ID. It is
        /// built in InitSubscriptions and changed only by AddToSubscriptions and
        /// RemoveFromSubscriptions.
        /// </summary>
        private ConcurrentDictionary<long, ConcurrentDictionary<string, ConcurrentDictionary<long, long>>> assignmentEventSubscriptions;
        private readonly IEnumerable<IEventProcessor> eventProcessors;

        public ItemAssignmentEventListenerService(Application app) : base(app)
        {
            // Each item event is passed to every processor, in this list order.
            eventProcessors = new List<IEventProcessor>
            {
                new FollowAssignedItemProcessor(provider, this.app.Portal),
                new NotifyOnAssignedItemProcessor(provider, this.app.Portal)
            };
        }

        protected override bool IsItemEventApplicable(OblaTec.BW2Browser.ItemEventArgs e,
            OblaTec.BW2Global.ServerEventEnum type)
        {
            // Changes to the subscription object itself are always queued so that the index can be
            // updated.
            if (IsSubscriptionItemEvent(e))
            {
                return true;
            }

            if (type == ServerEventEnum.CreateEvent || type == ServerEventEnum.UpdateEvent || type == ServerEventEnum.DeleteEvent)
            {
                long boid = 0;

                // Other events qualify only when they carry an "ItemAssigned" value and the item's
                // business object ID has an entry in the index.
                if (e.TryGetValueAsInt64("ItemAssigned", ref boid) &&
                    this.assignmentEventSubscriptions.ContainsKey(e.ItemId.Boid))
                {
                    return true;
                }
            }

            return false;
        }

        protected override bool IsSubscriptionItemEvent(ItemEventArgs e) {
            return e.ItemId.Boid == Constants.Common.Objects.ItemAssignmentSubscription.Id;
        }

        protected override void InitSubscriptions() {
            assignmentEventSubscriptions = new ConcurrentDictionary<long, ConcurrentDictionary<string, ConcurrentDictionary<long, long>>>();
            var sqlQuery =
                @"SELECT UserItemAssignmentSubscription_Item_BusinessObject_ID, UserItemAssignmentSubscription_Item_PropertyName
, UserItemAssignmentSubscription_User_ID, UserItemAssignmentSubscription_ID
FROM terpUserItemAssignmentSubscriptions";
            var tableFromCache = app.Portal.GetTableNoCacheUpdate(sqlQuery);
            // Each row is projected to (object ID, user ID, property name, subscription ID). The
            // call below reorders these to match AddToSubscriptions' parameters.
            foreach (var subData in tableFromCache.GetTableRows().Select(row => (
                row.AsInt64("UserItemAssignmentSubscription_Item_BusinessObject_ID"),
                row.AsInt64("UserItemAssignmentSubscription_User_ID"),
                row.AsString("UserItemAssignmentSubscription_Item_PropertyName"),
                row.AsInt64("UserItemAssignmentSubscription_ID"))).ToList())
            {
                AddToSubscriptions(subData.Item1, subData.Item3, subData.Item2, subData.Item4);
            }
        }

        protected override void ProcessSubscriptionChangedEvents(IEnumerable<(ItemEventArgs e, ServerEventEnum type)> events) {
            foreach (var eventData in events)
            {
                long boid = 0;
                long userId = 0;
                string changedPropertyName = null;

                // The object ID, user ID and property name are read from the subscription event's
                // own values.
                if (!eventData.e.TryGetValueAsInt64("UserItemAssignmentSubscription_Item_BusinessObject_ID", ref boid) ||
                    !eventData.e.TryGetValueAsInt64("UserItemAssignmentSubscription_User_ID", ref userId) || !eventData.e.TryGetValue("UserItemAssignmentSubscription_Item_PropertyName", ref changedPropertyName))
                {
                    ts.Error($"UserItemAssignmentSubscription business object event without dictionary data: SubscriptionId [{eventData.e.ItemId}], User [{this.app.Portal.Cache.GetItemTextMedium(eventData.e.UserId)}], Type [{Enum.GetName(typeof(ServerEventEnum), eventData.type)}]");

                    // Returning here also skips every later event in the same batch.
                    return;
                }

                if (eventData.type == ServerEventEnum.DeleteEvent)
                {
                    // Removal drops only the user's entry; inner dictionaries left empty stay in
                    // the index.
                    RemoveFromSubscriptions(boid, changedPropertyName, userId);
                }
                else {
                    // For create and update events, the event's item ID is stored as the
                    // subscription ID.
                    AddToSubscriptions(boid, changedPropertyName, userId, eventData.e.ItemId.Id);
                }
            }
        }
        protected override void ProcessItemEvents(IEnumerable<(ItemEventArgs e, ServerEventEnum type)> events) {
            foreach (var eventData in events)
            {
                foreach (var eventProcessor in eventProcessors) {
                    eventProcessor.ProcessItemEvent(assignmentEventSubscriptions, eventData.e);
                }
            }
        }

        /// <summary>
        /// Inserts the user's subscription and creates any missing levels along the way.
        /// AddOrUpdate with an update function that returns oldValue keeps whichever inner
        /// dictionary was stored first if another thread adds the same key at the same time. TryAdd
        /// leaves an existing entry for the user untouched, so a repeated subscription keeps its
        /// first subscription ID.
        /// </summary>
        private void AddToSubscriptions(long boid, string propertyName, long userId, long subscriptionId) {

            if (!this.assignmentEventSubscriptions.TryGetValue(boid, out var removedAssignmentSubscriptions))
            {
                removedAssignmentSubscriptions = this.assignmentEventSubscriptions.AddOrUpdate(boid, new ConcurrentDictionary<string, ConcurrentDictionary<long, long>>(), (key, oldValue) => oldValue);
            }

            if (!removedAssignmentSubscriptions.TryGetValue(propertyName, out var assignmentSubscriptions))
            {
                assignmentSubscriptions = removedAssignmentSubscriptions.AddOrUpdate(propertyName, new ConcurrentDictionary<long, long>(), (key, oldValue) => oldValue);
            }

            assignmentSubscriptions.TryAdd(userId, subscriptionId);
        }

        /// <summary>
        /// Removes the user's entry under the given object ID and property name. Missing levels or
        /// users are ignored.
        /// </summary>
        private void RemoveFromSubscriptions(long boid, string propertyName, long userId) {

            if (this.assignmentEventSubscriptions.TryGetValue(boid, out var removedAssignmentSubscriptions) &&
                    removedAssignmentSubscriptions.TryGetValue(propertyName, out var assignmentSubscriptions)) {
                assignmentSubscriptions.TryRemove(userId, out var removedSubscription);
            }
        }
    }

    public class FollowAssignedItemProcessor : IEventProcessor {
        private static readonly TraceSource ts = new TraceSource("LegacyTraceSource");
        private readonly IItemSubscriptionBuilderProvider provider;
        private readonly Portal portal;

        public FollowAssignedItemProcessor(IItemSubscriptionBuilderProvider provider, Portal portal) {
            this.provider = provider;
            this.portal = portal;
        }

        /// <summary>
        /// Works in two passes over the properties subscribed for the item's business object type.
        /// First, each property's current value is read as a user ID, and a subscribed user not yet
        /// handled follows the item. Then, unless the event is a restore or a recycle-bin deletion,
        /// each property's "Original_" value is read, and that user is unfollowed if subscribed and
        /// not handled in either pass. Example: Owner changes from user 7 to user 9, both
        /// subscribed; user 9 follows and user 7 unfollows. If Owner stays 9, the original value 9
        /// is skipped.
        /// </summary>
        public void ProcessItemEvent(ConcurrentDictionary<long, ConcurrentDictionary<string, ConcurrentDictionary<long, long>>> assignmentEventSubscriptions,
            ItemEventArgs eventArgs) {
            if (!assignmentEventSubscriptions.TryGetValue(eventArgs.ItemId.Boid, out var removedAssignmentSubscriptions))
            {
                return;
            }

            var itemBuilder = this.provider.GetItemSubscriptionBuilder(eventArgs.ItemId.Boid);
            if (itemBuilder == null)
            {
                return;
            }

            // Types whose builder lists no notify-on-change properties are skipped entirely.
            if (!itemBuilder.GetNotifyOnChangePropertyNames().Any())
            {
                return;
            }

            // Ensures that a user matched by several properties is followed only once per event.
            var processedUsers = new HashSet<long>();

            foreach (var subscription in removedAssignmentSubscriptions)
            {
                if (!eventArgs.ContainsKey(subscription.Key))
                {
                    continue;
                }

                var userId = 0L;
                if (!(eventArgs.TryGetValueAsInt64(subscription.Key, ref userId)))
                {
                    continue;
                }

                if (processedUsers.Contains(userId))
                {
                    continue;
                }

                // Only users subscribed on this specific property name are followed.
                if (subscription.Value.ContainsKey(userId))
                {
                    this.TryFollowObject(eventArgs, userId, itemBuilder);

                    processedUsers.Add(userId);
                }
            }

            var restored = 0L;
            // Either value ends processing before the unfollow pass, so restores and recycle-bin
            // deletions never remove followings.
            if (eventArgs.TryGetValueAsInt64("ItemRestored", ref restored))
            {
                return;
            }

            var restoredFromRecycleBin = 0L;
            if (eventArgs.TryGetValueAsInt64("ItemDeletedFromRecycleBin", ref restoredFromRecycleBin))
            {
                return;
            }

            // Users followed above are still assigned, so they stay in the set and are not unfollowed.
            processedUsers = new HashSet<long>(processedUsers);

            foreach (var subscription in removedAssignmentSubscriptions)
            {
                var originalKey = $"Original_{subscription.Key}";
                if (!eventArgs.ContainsKey(originalKey))
                {
                    continue;
                }

                var userId = 0L;
                if (!(eventArgs.TryGetValueAsInt64(originalKey, ref userId)))
                {
                    continue;
                }

                if (processedUsers.Contains(userId))
                {
                    continue;
                }

                if (subscription.Value.ContainsKey(userId))
                {
                    this.TryUnFollowObject(eventArgs, userId);

                    processedUsers.Add(userId);
                }
            }
        }

        /// <summary>
        /// Builds one transactional script: a select for an existing status subscription for this
        /// item and user, then the save of a new subscription item guarded by AddIf with
        /// DBCondition.Empty on that select. The script is executed once. If building the item
        /// throws, the error is logged and the script is still closed with AddEndIf and executed.
        /// </summary>
        private void TryFollowObject(ItemEventArgs e, long userId, IItemSubscriptionBuilder builder)
        {
            using (var transactionalScript = this.portal.CreateTransactionalDBScript())
            {
                var itemExistQuery = $@"SELECT TOP 1 1 
FROM terpUserItemStatusEventSubscriptions
WHERE UserItemStatusEventSubscription_Item_ID = {e.ItemId.Id}
AND UserItemStatusEventSubscription_User_ID = {userId}";

                transactionalScript.AddSelect("ItemFollowing", itemExistQuery);
                transactionalScript.AddIf(DBCondition.Empty, "ItemFollowing");
                BusinessItem item = null;
                try
                {
                    // The subject comes from the builder for the item's type, and the date is the
                    // local current time.
                    item = this.portal.CreateItem(Constants.Common.Objects.ItemStatusUpdateSubscription.Guid, false);
                    item.Properties["UserItemStatusEventSubscription_User_ID"].ManagedValue = userId;
                    item.Properties["UserItemStatusEventSubscription_Item_ID"].ManagedValue = e.ItemId.Id;
                    item.Properties["UserItemStatusEventSubscription_Item_BOID"].ManagedValue = e.ItemId.Boid;
                    item.Properties["UserItemStatusEventSubscription_Subject"].ManagedValue = builder.GetSubject(e.ItemId);
                    item.Properties["UserItemStatusEventSubscription_Date"].ManagedValue = DateTime.Now;
                    item.SaveAndCloseToDBScript(transactionalScript, false);
                }
                catch (Exception exception)
                {
                    ts.Error(exception, $"Failed to create item following on assignment.");
                }
                finally
                {
                    // Runs whether or not the save succeeded, so the item is not left open.
                    BusinessItem.CloseItemIfOpen(item);
                }

                transactionalScript.AddEndIf();
                transactionalScript.Execute();
            }
        }

        /// <summary>
        /// Looks up this user's status subscription on the item and deletes only the first row
        /// returned. If there is no row, nothing is done, and a failed delete is logged rather than
        /// thrown.
        /// </summary>
        private void TryUnFollowObject(ItemEventArgs e, long userId) {
            var userClosingEventData = $@"SELECT UserItemStatusEventSubscription_ID 
FROM terpUserItemStatusEventSubscriptions
WHERE UserItemStatusEventSubscription_Item_ID = {e.ItemId.Id}
AND UserItemStatusEventSubscription_User_ID = {userId}";

            var tableFromCache = this.portal.GetTableNoCacheUpdate(userClosingEventData);
            if (tableFromCache.Rows.Count == 0)
            {
                return;
            }

            var subscriptionId = tableFromCache.GetValueAsInt64(0, "UserItemStatusEventSubscription_ID");

            try
            {
                this.portal.DeleteItem(subscriptionId, Constants.Common.Objects.ItemStatusUpdateSubscription.Id, null, null);
            }
            catch (Exception exception)
            {
                ts.Error(exception, $"Failed to delete item following on unassignment.");
            }
        }
    }
}
