/*
 * Turns the portal's item created, updated and deleted events into row updates for a grid. Init
 * sets the row loader and an optional filter of business object ids. StartAsync stores the tracked
 * rows with their content hashes and the add/update and delete callbacks, then subscribes to the
 * events and starts a timer. OnChange queues item ids in changes, CheckChanges drains that queue
 * once events pause or a time limit passes, and CheckItem reloads each row and calls back only
 * when the row is gone or its hash differs. StopAsync unsubscribes, clears the queue and cancels
 * the timer.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Infos;
using Nortavex.Utils;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Nortavex.ObjectModel;

namespace Nortavex.BW2Client.Extensions.Grid
{
    internal class ItemAutoupdateController : IItemAutoupdateController
    {
        private static readonly TraceSource trace = new TraceSource("LegacyTraceSource");

        private readonly Portal portal;
        /// <summary>
        /// When empty, OnChange lets events for every business object through; when filled by Init,
        /// only these ids pass.
        /// </summary>
        private readonly HashSet<long> itemBoids = new HashSet<long>();
        /// <summary>
        /// Pending item ids. Keying by item id means a burst of events for one item becomes one
        /// reload.
        /// </summary>
        private readonly ConcurrentDictionary<ItemUniqueId, BusinessObjectInfo> changes = new ConcurrentDictionary<ItemUniqueId, BusinessObjectInfo>();
        private readonly TimeSpan waitDelaySeconds = TimeSpan.FromSeconds(1);
        private readonly TimeSpan waitLimitSeconds = TimeSpan.FromSeconds(10);

        private Func<long, Task<DataRow>> getDataRowFunc;
        private volatile bool isStarted;
        /// <summary>
        /// Maps each tracked row key to the hash of its last known contents; CheckItem compares
        /// against it to skip unchanged rows.
        /// </summary>
        private ConcurrentDictionary<object, int?> autoupdateItems;
        private Action<DataRow> addOrUpdateDataRow;
        private Action<object> deleteDataRow;
        private DateTime lastAddedChange;
        private CancellationTokenSource cancellationTokenSource;
        /// <summary>
        /// Starts as DateTime.MinValue, so the first CheckChanges pass with pending changes never
        /// waits for the ten-second limit.
        /// </summary>
        private DateTime lastCheckedChanges;

        public ItemAutoupdateController(Portal portal)
        {
            this.portal = portal;
        }

        /// <summary>
        /// Must run before StartAsync, because CheckItem calls getDataRowFunc. A guid naming a
        /// group adds every member's id; any other non-empty guid is looked up as a single business
        /// object.
        /// </summary>
        public void Init(Func<long, Task<DataRow>> getDataRowFunc, string itemTypeGuid)
        {
            if (getDataRowFunc == null)
                throw new ArgumentNullException(nameof(getDataRowFunc));

            this.getDataRowFunc = getDataRowFunc;

            if (!itemTypeGuid.IsEmpty())
            {
                if (portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(itemTypeGuid))
                {
                    foreach (var item in portal.ConfigurationInfo.BusinessObjectGroupInfos[itemTypeGuid].Members())
                    {
                        itemBoids.Add(item.ID);
                    }
                }
                else
                {
                    itemBoids.Add(portal.ConfigurationInfo.BusinessObjectInfos[itemTypeGuid].ID);
                }
            }
        }

        public void StartAsync(IDictionary<object, int?> autoupdateItems, Action<DataRow> addOrUpdateDataRow, Action<object> deleteDataRow)
        {
            // The body runs on a background task, so the subscription may not exist yet when this
            // method returns. Calling Stop first keeps a restart from subscribing OnChange twice.
            Task.Factory.StartNew(() =>
            {
                trace.ExecuteWithTrace(() =>
                {
                    Stop();
                    isStarted = true;
                    // Copied into a concurrent dictionary, so later changes to the caller's
                    // dictionary do not reach the controller, and CheckItem tasks can update it in
                    // parallel.
                    this.autoupdateItems = new ConcurrentDictionary<object, int?>(autoupdateItems);
                    this.addOrUpdateDataRow = addOrUpdateDataRow;
                    this.deleteDataRow = deleteDataRow;
                    SubscribeEvents();
                });
            });
        }

        public void StopAsync()
        {
            Task.Factory.StartNew(() =>
            {
                trace.ExecuteWithTrace(() =>
                {
                    Stop();
                });
            });
        }

        private void Stop()
        {
            // The isStarted guard makes repeated Stop calls harmless and skips unsubscribing when
            // nothing was subscribed.
            if (!isStarted)
                return;

            isStarted = false;
            autoupdateItems = null;
            addOrUpdateDataRow = null;
            deleteDataRow = null;

            UnsubscribeEvents();
        }

        private void SubscribeEvents()
        {
            portal.Application.ItemEventCreated += OnChange;
            portal.Application.ItemEventUpdated += OnChange;
            portal.Application.ItemEventDeleted += OnChange;

            // The token source is created before the timer task starts; UnsubscribeEvents cancels
            // and clears it, which is what ends the timer run.
            cancellationTokenSource = new CancellationTokenSource();
            Task.Factory.StartNew(() =>
            {
                if (cancellationTokenSource == null)
                    return;
                TaskExtensions.RunOnTimer(CheckChanges, waitDelaySeconds, cancellationTokenSource.Token);
            });
        }

        private void OnChange(ItemEventArgs e)
        {
            trace.ExecuteWithTrace(() =>
            {
                if (itemBoids.Count > 0 && !itemBoids.Contains(e.ItemId.Boid))
                    return;

                // An item already waiting in changes is not queued again.
                if (changes.ContainsKey(e.ItemId))
                    return;

                changes.AddOrUpdate(e.ItemId, portal.ConfigurationInfo.BusinessObjectInfos[e.ItemId.Boid], (k, v) => v);
                lastAddedChange = DateTime.Now;
            });
        }

        private void UnsubscribeEvents()
        {
            portal.Application.ItemEventCreated -= OnChange;
            portal.Application.ItemEventUpdated -= OnChange;
            portal.Application.ItemEventDeleted -= OnChange;
            changes.Clear();

            cancellationTokenSource?.Cancel();
            cancellationTokenSource?.Dispose();
            cancellationTokenSource = null;
        }

        private void CheckChanges()
        {
            trace.ExecuteWithTrace(() =>
            {
                if (EnumerableExtensions.IsEmpty(changes))
                    return;

                if (!isStarted)
                    return;

                var now = DateTime.Now;
                // Waits while events keep coming, but not forever. Example: events arrive every
                // half second; each tick sees the last change under one second old and returns,
                // until ten seconds have passed since the last drain, and then it drains anyway.
                // If events stop, the drain comes on the first tick one second after the last
                // event.
                if (now - lastAddedChange < waitDelaySeconds && now - lastCheckedChanges < waitLimitSeconds)
                    return;

                // For an imported solution the controller shuts itself down instead of reloading
                // rows.
                if (portal.IsImportedSolution)
                {
                    StopAsync();
                    return;
                }

                // Keys are copied first so new events can be added while the loop runs. TryRemove
                // lets only one caller take each key.
                foreach (var key in changes.Keys.ToList())
                {
                    if (!changes.TryRemove(key, out var info))
                        continue;

                    Task.Factory.StartNew(async () =>
                    {
                        await CheckItem(key, info);
                    });
                }
                lastCheckedChanges = now;
            });
        }

        private async Task CheckItem(ItemUniqueId itemId, BusinessObjectInfo info)
        {
            await trace.ExecuteWithTraceAsync(async () =>
            {
                if (!isStarted)
                    return;

                var dataRow = await getDataRowFunc(itemId.Id);
                // An item that is neither tracked nor loadable is not part of this grid and is
                // ignored. The id is looked up as an int key, so autoupdateItems entries must use
                // int keys to match.
                if (!autoupdateItems.TryGetValue((int)itemId.Id, out var hashCode) && dataRow == null)
                    return;

                if (dataRow == null)
                {
                    autoupdateItems.TryRemove((int)itemId.Id, out hashCode);
                    deleteDataRow?.Invoke(itemId.Id);
                    return;
                }

                // An untracked item that does load leaves hashCode null, which never equals this
                // hash, so the row is added and starts being tracked.
                var currentHashCode = dataRow.ItemArray.GetItemsHashCode();
                if (currentHashCode == hashCode)
                    return;

                autoupdateItems.AddOrUpdate((int)itemId.Id, currentHashCode, (k, v) => currentHashCode);
                addOrUpdateDataRow?.Invoke(dataRow);
            });
        }
    }
}
