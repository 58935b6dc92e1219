/*
 * Keeps an in-memory set of the item IDs the portal's current user follows for status updates, so
 * IsItemSubscribed answers without a database query. The constructor loads the user's rows from
 * terpUserItemStatusEventSubscriptions. It then attaches to the application's item created and
 * deleted events to add or remove IDs as that user's ItemStatusUpdateSubscription items change,
 * and Dispose detaches both handlers. For a service user nothing is loaded or attached, so every
 * lookup returns false. Only the dictionary's keys matter; the byte values are placeholders.
 */
using System;
using System.Collections.Concurrent;
using System.Linq;
using OblaTec.BW2Browser;
using Nortavex.BW2Client.Extensions;

namespace Nortavex.Business.Common.ItemFollowing
{
    public class ItemStatusSubscriptionCache : IItemStatusSubscriptionCache, IDisposable
    {
        private readonly Portal portal;
        private readonly ConcurrentDictionary<long, byte> itemStatusSubscriptions = new ConcurrentDictionary<long, byte>();

        public ItemStatusSubscriptionCache(Portal portal)
        {
            this.portal = portal;

            if (portal.User.IsServiceUser)
            {
                return;
            }

            // The set is loaded before the handlers attach, so it is filled before any handled
            // event can change it.
            InitSubscriptions();

            this.portal.Application.ItemEventCreated += OnItemEventCreated;
            this.portal.Application.ItemEventDeleted += OnItemEventDeleted;
        }

        public bool IsItemSubscribed(long itemID)
        {
            return itemStatusSubscriptions.ContainsKey(itemID);
        }

        private void InitSubscriptions()
        {
            var query = $@"SELECT UserItemStatusEventSubscription_Item_ID  
            FROM terpUserItemStatusEventSubscriptions
            WHERE UserItemStatusEventSubscription_User_ID = {portal.User.ID}";

            var subscriptions = portal.GetTableNoCacheUpdate(query).GetTableRows()
                                   .Select(r => Convert.ToInt64(r[ "UserItemStatusEventSubscription_Item_ID"]));

            foreach (var sub in subscriptions)
            {
                // TryAdd ignores a repeated item ID, so duplicate rows leave a single entry.
                itemStatusSubscriptions.TryAdd(sub, 0);
            }
        }

        private void OnItemEventCreated(ItemEventArgs e)
        {
            long itemId = 0, userId = 0;
            // Only status-subscription items of the current user count, and both IDs must be
            // present in the event data; any other event is ignored. These key names match those
            // ItemStatusUpdateSubscription writes to DataDictionary.
            if (e.ItemId.Boid == Constants.Common.Objects.ItemStatusUpdateSubscription.Id
                && e.TryGetValueAsInt64("UserItemStatusEventSubscription_Item_ID", ref itemId)
                && e.TryGetValueAsInt64("UserItemStatusEventSubscription_User_ID", ref userId)
                && userId == portal.User.ID)
            {
                itemStatusSubscriptions.TryAdd(itemId, 0);
            }
        }

        private void OnItemEventDeleted(ItemEventArgs e)
        {
            long itemId = 0, userId = 0;
            if (e.ItemId.Boid == Constants.Common.Objects.ItemStatusUpdateSubscription.Id
                && e.TryGetValueAsInt64("UserItemStatusEventSubscription_Item_ID", ref itemId)
                && e.TryGetValueAsInt64("UserItemStatusEventSubscription_User_ID", ref userId)
                && userId == portal.User.ID)
            {
                // Removing an ID that is not in the set does nothing.
                itemStatusSubscriptions.TryRemove(itemId, out byte temp);
            }
        }

        // unsubscribe
        public void Dispose()
        {
            // Returns quietly when the portal or its application is null, leaving nothing to
            // detach from.
            if (portal?.Application == null)
                return;

            portal.Application.ItemEventCreated -= OnItemEventCreated;
            portal.Application.ItemEventDeleted -= OnItemEventDeleted;
        }
    }
}
