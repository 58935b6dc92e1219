/*
 * Sends a notification to users following an item when that item's status changes, then records
 * the notification subject and change time on each subscription item. An in-memory set of (type,
 * user) pairs, loaded in the base constructor, only filters which update events are worth
 * handling. The actual recipients for each changed item are read from
 * terpUserItemStatusEventSubscriptions once per batch. Subscription-item events are processed
 * before item events in each batch, keeping the filter set current.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;

using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;

using OblaTec.BW2Global;
using Application = OblaTec.BW2Browser.Application;

using Nortavex;
using Nortavex.Business.Common.ItemFollowing;
using Nortavex.BW2Client.Extensions;
using Nortavex.Diagnostics.Extensions;
using Nortavex.ObjectModel;

using Constants = Nortavex.Business.Constants;

namespace Nortavex.Business.Service.ItemFollowing
{
	public class ItemStatusSubscriptionEventListenerService : SubscriptionEventListenerServiceBase
	{
        /// <summary>
        /// Keyed by Boid and then by user id. The byte value is always 0, so the inner dictionary
        /// works as a set. It serves only as a filter and holds no subscription ids.
        /// </summary>
        private ConcurrentDictionary<long, ConcurrentDictionary<long, byte>> statusUpdateEventSubscriptions;

		public ItemStatusSubscriptionEventListenerService(Application app)
			: base(app)
		{
		}

        /// <summary>
        /// Non-subscription items pass only on UpdateEvent, only when the event carries
        /// ItemStatusUpdated, and only when their Boid is in the set.
        /// </summary>
        protected override bool IsItemEventApplicable(ItemEventArgs e, ServerEventEnum type)
        {
            var isItemSubscription = IsSubscriptionItemEvent(e);
            if (isItemSubscription)
            {
                return true;
            }
            else
            {
                if (type == ServerEventEnum.UpdateEvent)
                {
                    long statusUpdated = 0;
                    if (e.TryGetValueAsInt64("ItemStatusUpdated", ref statusUpdated) && statusUpdateEventSubscriptions.ContainsKey(e.ItemId.Boid))
                    {
                        return true;
                    }
                }
            }

            return false;
        }

        protected override bool IsSubscriptionItemEvent(ItemEventArgs e)
        {
            return e.ItemId.Boid == Constants.Common.Objects.ItemStatusUpdateSubscription.Id;
        }

		protected override void InitSubscriptions()
        {
            statusUpdateEventSubscriptions = new ConcurrentDictionary<long, ConcurrentDictionary<long, byte>>();
            // DISTINCT collapses several subscriptions by one user on items of the same type into
            // a single (boid, user) pair.
            var query = @"SELECT DISTINCT UserItemStatusEventSubscription_Item_BOID, UserItemStatusEventSubscription_User_ID
FROM terpUserItemStatusEventSubscriptions";
            var allSubscriptions = app.Portal.GetTableNoCacheUpdate(query).GetTableRows().Select(r => (boId: r.AsInt64("UserItemStatusEventSubscription_Item_BOID"), userId: r.AsInt64("UserItemStatusEventSubscription_User_ID"))).ToList();
            foreach (var subscription in allSubscriptions)
            {
                // This uses the same check-then-AddOrUpdate pattern as below. The indexer on the
                // next line relies on the entry existing by then.
                if (!statusUpdateEventSubscriptions.ContainsKey(subscription.boId))
                {
                    statusUpdateEventSubscriptions.AddOrUpdate(subscription.boId, new ConcurrentDictionary<long, byte>(), (key, oldValue) => oldValue);
                }

                statusUpdateEventSubscriptions[subscription.boId].TryAdd(subscription.userId, 0);
            }
        }

        protected override void ProcessSubscriptionChangedEvents(IEnumerable<(ItemEventArgs e, ServerEventEnum type)> events)
        {
            foreach (var subscriptionEvent in events)
            {
                // A deletion cannot be applied to the set directly, because several subscriptions
                // may share one (boid, user) pair. Instead the whole set is reloaded and the
                // method returns, so later events in the batch are not processed.
                if (subscriptionEvent.type == ServerEventEnum.DeleteEvent)
                {
                    InitSubscriptions();
                    return;
                }

                // An UpdateEvent also returns here, so only creations fall through to the
                // incremental add below.
                if (subscriptionEvent.type == ServerEventEnum.UpdateEvent)
                {
                    return;
                }

                long boid = 0;
                long userId = 0;
                // If either field is missing, the error is logged, the set is rebuilt from the
                // database and processing of the batch stops.
                if (!subscriptionEvent.e.TryGetValueAsInt64("UserItemStatusEventSubscription_Item_BOID", ref boid)
                    || !subscriptionEvent.e.TryGetValueAsInt64("UserItemStatusEventSubscription_User_ID", ref userId))
                {
                    ts.Error($"UserItemStatusEventSubscription business object event without dictionary data: SubscriptionId [{subscriptionEvent.e.ItemId}], User [{app.Portal.Cache.GetItemTextMedium(subscriptionEvent.e.UserId)}], Type [{Enum.GetName(typeof(ServerEventEnum), subscriptionEvent.type)}].");
                    InitSubscriptions();
                    return;
                }

                if (!statusUpdateEventSubscriptions.ContainsKey(boid))
                {
                    statusUpdateEventSubscriptions.AddOrUpdate(boid, new ConcurrentDictionary<long, byte>(), (key, oldValue) => oldValue);
                }

                statusUpdateEventSubscriptions[boid].TryAdd(userId, 0);
            }
        }

        protected override void ProcessItemEvents(IEnumerable<(ItemEventArgs e, ServerEventEnum type)> events)
        {
            // An empty batch returns before any database query is made.
            if (!events.Any())
            {
                return;
            }

            // A single query covers every item in the batch rather than one query per event.
            var itemSubscriptions = LoadItemSubscriptions(events.Select(e => e.e));
            foreach (var itemEvent in events)
            {
                try
                {
                    // The key here is the item Id, matching the Item_ID column. An ILookup indexer
                    // returns an empty sequence for a missing key, so items without followers are
                    // skipped without an exception.
                    var subscriptions = itemSubscriptions[itemEvent.e.ItemId.Id];
                    if (subscriptions.Any())
                    {
                        SendItemStatusUpdateNotifications(itemEvent.e, subscriptions);
                    }
                }
                catch (Exception ex)
                {
                    ts.Error(ex, "Failed to send item status update notification");
                }
            }
        }

        private ILookup<long, (long userId, long subscriptionId)> LoadItemSubscriptions(IEnumerable<ItemEventArgs> statusChangeEvents)
        {
            if (!statusChangeEvents.Any())
            {
                // An empty lookup is returned without a query. Its key selector never runs.
                return Enumerable.Empty<(long userId, long subscriptionId)>().ToLookup(x => 0L);
            }

            // The IN list is made from distinct numeric item ids. For events on items 5, 7 and 5
            // it reads "IN (5, 7)". The tuple field named boId below actually holds the item id.
            var query = $@"SELECT UserItemStatusEventSubscription_ID, UserItemStatusEventSubscription_Item_ID, UserItemStatusEventSubscription_User_ID
FROM terpUserItemStatusEventSubscriptions 
WHERE UserItemStatusEventSubscription_Item_ID IN ({string.Join(", ", statusChangeEvents.Select(x => x.ItemId.Id).Distinct())})";
            return app.Portal.GetTableNoCacheUpdate(query)
                .GetTableRows()
                .Select(r => (
                    boId: r.AsInt64("UserItemStatusEventSubscription_Item_ID"),
                    userId: r.AsInt64("UserItemStatusEventSubscription_User_ID"),
                    subscriptionId: r.AsInt64("UserItemStatusEventSubscription_ID")))
                .ToLookup(x => x.boId, x => (x.userId, x.subscriptionId));
        }

        private void SendItemStatusUpdateNotifications(ItemEventArgs e, IEnumerable<(long userId, long subscriptionId)> userSubscriptions)
        {
            // The builder is resolved once per event. The text is built per user because
            // BuildStatusUpdateNotificationText takes the recipient's id.
            var builder = GetNotificationBuilder(e.ItemId.Boid);
            var notificationService = ContainerFactory.GetItem<INotificationService>();
            var title = new LocalizableMessage("ItemStatusUpdateNotificationSubject", "The status of [{Object:medium}] was changed");
            title.SetId("Object", e.ItemId.Boid);
            foreach (var user in userSubscriptions)
            {
                // The user who changed the status is skipped.
                if (e.UserId == user.userId)
                {
                    continue;
                }

                var notification = builder.BuildStatusUpdateNotificationText(e, user.userId);
                var parameters = new NotificationParameters(
                    e.ItemId,
                    title,
                    notification.Message,
                    Constants.Common.Dimensions.UserNotificationTypeSystem.Id,
                    "System",
                    new ItemUniqueId(user.subscriptionId, Constants.Common.Objects.ItemStatusUpdateSubscription.Id));
                notificationService.TryCreateNotification(new ItemUniqueId(user.userId, Constants.Organization.Objects.Employee.Id), parameters);
                // The subscription item is updated after each notification. An exception here
                // propagates to ProcessItemEvents, which skips the remaining users of this event.
                UpdateSubscription(e, user.subscriptionId, notification.Subject);
            }
        }

        private void UpdateSubscription(ItemEventArgs e, long subscriptionId, string subject)
        {
            // The item is opened for writing. The finally block calls CloseItemIfOpen whether
            // setting the properties or saving succeeds or throws.
            BusinessItem subscriptionItem = app.Portal.OpenItem(subscriptionId, BusinessItem.OpenStyle.OpenForWrite, null);
            try
            {
                subscriptionItem.Properties["UserItemStatusEventSubscription_Subject"].ManagedValue = subject;
                // The change date is the event's DateTime, not the current time.
                subscriptionItem.Properties["UserItemStatusEventSubscription_ChangeDate"].ManagedValue = e.DateTime;
                subscriptionItem.SaveAndClose();
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(subscriptionItem);
            }
        }
    }
}
