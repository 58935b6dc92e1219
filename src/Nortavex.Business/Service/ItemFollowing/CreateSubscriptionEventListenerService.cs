/*
 * Keeps an in-memory map from business object type to the users subscribed to creations of that
 * type, and sends each of them a notification when an item of that type is created. The map is
 * loaded from terpUserCreateEventSubscriptions when the base constructor runs. After that it is
 * kept current by events on the subscription items themselves. In each batch the base class hands
 * subscription-item events to ProcessSubscriptionChangedEvents before the remaining events reach
 * ProcessItemEvents, so subscriber changes in a batch apply to that batch's notifications.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;

using OblaTec.BW2Browser;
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
	public class CreateSubscriptionEventListenerService : SubscriptionEventListenerServiceBase
	{
        /// <summary>
        /// Outer key is the business object type id (Boid), inner key is the user id, and the value
        /// is the subscription item id. InitSubscriptions replaces the whole field rather than
        /// clearing it.
        /// </summary>
        private ConcurrentDictionary<long, ConcurrentDictionary<long, long>> createEventSubscriptions;

		public CreateSubscriptionEventListenerService(Application app)
            : base(app) { }

        /// <summary>
        /// Subscription items pass for any event type. Other items pass only on CreateEvent and
        /// only when their Boid has an entry. An entry whose inner dictionary has been emptied by
        /// removals still passes; ProcessItemEvents then loops over no users.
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
                if (type == ServerEventEnum.CreateEvent)
                {
                    if (createEventSubscriptions.ContainsKey(e.ItemId.Boid))
                    {
                        return true;
                    }
                }
            }

            return false;
        }

        protected override bool IsSubscriptionItemEvent(ItemEventArgs e)
        {
            return e.ItemId.Boid == Constants.Common.Objects.CreateObjectSubscription.Id;
        }

        protected override void InitSubscriptions()
        {
            // A fresh dictionary drops every entry before the reload, so subscriptions deleted in
            // the database do not survive a resync.
            createEventSubscriptions = new ConcurrentDictionary<long, ConcurrentDictionary<long, long>>();
            var query = @"SELECT UserCreateEventSubscription_ID, UserCreateEventSubscription_BusinessObject_ID, UserCreateEventSubscription_User_ID
FROM terpUserCreateEventSubscriptions";
            // All rows are read into a list before any are added to the map.
            var allSubscriptions = app.Portal.GetTableNoCacheUpdate(query).GetTableRows().Select(r => (boId: r.AsInt64("UserCreateEventSubscription_BusinessObject_ID"), userId: r.AsInt64("UserCreateEventSubscription_User_ID"), subscriptionId: r.AsInt64("UserCreateEventSubscription_ID"))).ToList();
            foreach (var subscription in allSubscriptions)
            {
                AddToSubscriptions(subscription.boId, subscription.userId, subscription.subscriptionId);
            }
        }

        protected override void ProcessSubscriptionChangedEvents(IEnumerable<(ItemEventArgs e, ServerEventEnum type)> events)
        {
            foreach (var subscriptionEvent in events)
            {
                long boid = 0;
                long userId = 0;
                // If either field is missing, the error is logged and the map is rebuilt from the
                // database. The method then returns, so the rest of the batch is not processed and
                // the full reload takes its place.
                if (!subscriptionEvent.e.TryGetValueAsInt64("UserCreateEventSubscription_BusinessObject_ID", ref boid)
                    || !subscriptionEvent.e.TryGetValueAsInt64("UserCreateEventSubscription_User_ID", ref userId))
                {
                    ts.Error($"UserCreateEventSubscription business object event without dictionary data: SubscriptionId [{subscriptionEvent.e.ItemId}], User [{app.Portal.Cache.GetItemTextMedium(subscriptionEvent.e.UserId)}], Type [{Enum.GetName(typeof(ServerEventEnum), subscriptionEvent.type)}].");
                    InitSubscriptions();
                    return;
                }

                // Only DeleteEvent removes a subscriber. Every other event type adds one, using
                // the subscription item's own id as the stored value.
                if (subscriptionEvent.type == ServerEventEnum.DeleteEvent)
                {
                    RemoveFromSubscriptions(boid, userId);
                }
                else
                {
                    AddToSubscriptions(boid, userId, subscriptionEvent.e.ItemId.Id);
                }
            }
        }

        protected override void ProcessItemEvents(IEnumerable<(ItemEventArgs e, ServerEventEnum type)> events)
        {
            foreach (var itemEvent in events)
            {
                // Each event has its own try, so a failing builder or notification for one item
                // does not stop the rest of the batch.
                try
                {
                    // The lookup uses the item's type (Boid), not its Id, because subscriptions
                    // are per object type.
                    if (createEventSubscriptions.TryGetValue(itemEvent.e.ItemId.Boid, out ConcurrentDictionary<long, long> itemCreateSubscriptions))
                    {
                        SendCreateObjectNotifications(itemEvent.e, itemCreateSubscriptions);
                    }
                }
                catch (Exception ex)
                {
                    ts.Error(ex, "Failed to create user item event subscription notification.");
                }
            }
        }

        private void AddToSubscriptions(long boid, long userId, long subscriptionId)
        {
            // If another thread adds the same Boid between TryGetValue and AddOrUpdate, the update
            // delegate keeps the existing inner dictionary and returns it, so concurrent
            // subscribers are not lost.
            if (!createEventSubscriptions.TryGetValue(boid, out ConcurrentDictionary<long, long> itemSubscriptions))
            {
                itemSubscriptions = createEventSubscriptions.AddOrUpdate(boid, new ConcurrentDictionary<long, long>(), (key, oldValue) => oldValue);
            }

            // TryAdd keeps the first subscription id for a user. A duplicate (boid, user) pair
            // with a different id leaves the stored id unchanged.
            itemSubscriptions.TryAdd(userId, subscriptionId);
        }

        private void RemoveFromSubscriptions(long boid, long userId)
        {
            // The inner dictionary is left in place even when it becomes empty.
            if (createEventSubscriptions.TryGetValue(boid, out ConcurrentDictionary<long, long> itemSubscriptions))
            {
                long tmpUserId;
                itemSubscriptions.TryRemove(userId, out tmpUserId);
            }
        }

        private void SendCreateObjectNotifications(ItemEventArgs e, ConcurrentDictionary<long, long> subscriptions)
        {
            // The title and text are built once per event and shared by every recipient.
            var notificationService = ContainerFactory.GetItem<INotificationService>();
            var title = new LocalizableMessage("CreateObjectNotificationSubject", "A new [{Object:medium}] was created");
            title.SetId("Object", e.ItemId.Boid);
            var text = GetCreateNotificationText(e.ItemId, e.DateTime);
            foreach (var user in subscriptions)
            {
                // The user who created the item is not notified about their own creation.
                if (user.Key != e.UserId)
                {
                    // The last argument links the notification back to the subscription item whose
                    // id is stored for this user.
                    var parameters = new NotificationParameters(
                        e.ItemId,
                        title,
                        text,
                        Constants.Common.Dimensions.UserNotificationTypeSystem.Id,
                        "System",
                        new ItemUniqueId(user.Value, Constants.Common.Objects.CreateObjectSubscription.Id));
                    // The recipient is addressed as an Employee item whose id is the subscriber's
                    // user id.
                    notificationService.TryCreateNotification(new ItemUniqueId(user.Key, Constants.Organization.Objects.Employee.Id), parameters);
                }
            }
        }

        private LocalizableMessage GetCreateNotificationText(ItemUniqueId itemId, DateTime date)
        {
            // GetNotificationBuilder throws ArgumentException when no builder exists for the type;
            // ProcessItemEvents catches and logs it.
            var builder = GetNotificationBuilder(itemId.Boid);
            return builder.BuildCreateNotificationText(itemId, date).Message;
        }
    }
}
