/*
 * Keeps item counts for explorer views and tag folders current by loading each from its SQL query
 * once and then patching it from item events instead of reloading. Add and AddTagFolders load
 * counts on background tasks and raise the count-changed events. Init subscribes to the portal's
 * item created, updated and deleted events, which collect in a per-item map of pending changes,
 * and starts CheckChanges on a timer. CheckChanges waits for events to settle, drains the map and
 * passes the batch to UpdateCountersOnItemChanges, which rechecks only the changed ids against
 * each affected view's query. A failed recount puts its changes back and holds further recounts
 * for five seconds.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;
using Nortavex.BW2Client.Extensions;
using Nortavex.ObjectModel;
using Nortavex.Utils;

namespace Nortavex.Business.Common
{
    internal class BusinessItemCountManager : IBusinessItemCountManager, IDisposable
    {
        private static readonly TraceSource trace = new TraceSource("LegacyTraceSource");

        /// <summary>
        /// Explorer view counts keyed by the caller's view key. Each entry holds the query info and
        /// either a list of item ids or, for scalar queries, just a count.
        /// </summary>
        private readonly ConcurrentDictionary<object, BusinessItemCountItemInfo> countsForExplorerViews = new ConcurrentDictionary<object, BusinessItemCountItemInfo>();
        private readonly Portal portal;
        /// <summary>
        /// Pending item events keyed by item id. A newer event for the same item replaces the older
        /// one, so each item is rechecked once per batch however often it changed.
        /// </summary>
        private readonly ConcurrentDictionary<ItemUniqueId, ItemEventArgs> changes = new ConcurrentDictionary<ItemUniqueId, ItemEventArgs>();
        /// <summary>
        /// These timestamps drive the debounce in CheckChanges and the failure pause in
        /// SkipRecountAfterFailure. They start at DateTime.MinValue, so none of them holds back the
        /// first check.
        /// </summary>
        private DateTime lastCheckedChanges, lastAddedChange, lastFailedViewRecountRequestTime;
        private bool started;
        /// <summary>
        /// Tag folder counts keyed by tag id; several folders can share one query info and are
        /// recounted together.
        /// </summary>
        private readonly ConcurrentDictionary<long, BusinessItemCountItemInfo> countsForTagFolders = new ConcurrentDictionary<long, BusinessItemCountItemInfo>();
        private CancellationTokenSource refreshCancellationTokenSource;
        /// <summary>
        /// Together with the next two spans, this paces CheckChanges: a batch waits for one quiet
        /// second after the last event and four seconds after the last batch, but never waits more
        /// than ten seconds after the last batch.
        /// </summary>
        private readonly TimeSpan waitDelaySeconds = TimeSpan.FromSeconds(1);
        private readonly TimeSpan waitBetweenChecksSeconds = TimeSpan.FromSeconds(4);
        private readonly TimeSpan waitLimitSeconds = TimeSpan.FromSeconds(10);
        /// <summary>
        /// After a failed recount, batches arriving within this span are requeued instead of
        /// hitting the database again.
        /// </summary>
        private readonly TimeSpan waitBetweenFailedRecountSeconds = TimeSpan.FromSeconds(5);
        /// <summary>
        /// Cleared when the tag folder query returns at least the row limit. While it is false,
        /// UpdateCountersOnItemChanges leaves tag folders alone.
        /// </summary>
        private bool tagFoldersCountersEnabled = true;

        public BusinessItemCountManager(Portal portal)
        {
            this.portal = portal;
        }

        public event EventHandler<CountChangedEventArgs> OnExplorerViewCountChanged;

        public event EventHandler<CountChangedEventArgs> OnTagFolderCountChanged;

        /// <summary>
        /// A key already present answers from the cache without a query. A new key is loaded on a
        /// background task. Two quick calls for the same new key both query, and AddOrUpdate keeps
        /// whichever finishes last.
        /// </summary>
        public void Add(object key, BusinessItemCountInfo info)
        {
            if (countsForExplorerViews.TryGetValue(key, out var value))
            {
                // The cached count is raised on a task too, so callers always get the event
                // asynchronously, whether or not a query ran.
                Task.Factory.StartNew(delegate { OnExplorerViewCountChanged?.Invoke(key, new CountChangedEventArgs(value.Value.Count)); });
                return;
            }

            Task.Factory.StartNew(delegate
            {
                trace.ExecuteWithTrace(delegate
                {
                    value = GetItem(info);
                    countsForExplorerViews.AddOrUpdate(key, value, (k, i) => value);
                    OnExplorerViewCountChanged?.Invoke(key, new CountChangedEventArgs(value.Value.Count));
                }, "GetItem");
            });
        }

        /// <summary>
        /// One query loads every folder. LoadTagFolderViewCounts returns an entry for every
        /// requested key, so the indexer lookups below find each key.
        /// </summary>
        public void AddTagFolders(IEnumerable<long> keys, BusinessItemCountInfo info, int tagFoldersCountLimit)
        {
            Task.Factory.StartNew(delegate
            {
                trace.ExecuteWithTrace(delegate
                {
                    var tagFolderCounts = LoadTagFolderViewCounts(keys, info, tagFoldersCountLimit);
                    foreach (var key in keys)
                    {
                        countsForTagFolders.AddOrUpdate(key, tagFolderCounts[key], (k, i) => tagFolderCounts[key]);
                        OnTagFolderCountChanged?.Invoke(key, new CountChangedEventArgs(tagFolderCounts[key].Value.Count));
                    }
                }, "AddTagFolders");
            });
        }

        /// <summary>
        /// Only explorer views are removed one by one; tag folders are dropped all at once through
        /// ClearTagFolderCount.
        /// </summary>
        public void Remove(object key)
        {
            countsForExplorerViews.TryRemove(key, out _);
        }

        public void ClearTagFolderCount()
        {
            countsForTagFolders.Clear();
        }

        public void Dispose()
        {
            // Cancelling stops the CheckChanges timer started by Init; when Init never ran, the
            // null check skips this.
            refreshCancellationTokenSource?.Cancel();

            if (portal == null)
            {
                return;
            }

            portal.Application.ItemEventUpdated -= OnItemEvent;
            portal.Application.ItemEventCreated -= OnItemEvent;
            portal.Application.ItemEventDeleted -= OnItemEvent;
        }

        private BusinessItemCountItemInfo GetItem(BusinessItemCountInfo info)
        {
            var result = new BusinessItemCountItemInfo
            {
                Info = info
            };
            // Another view with an equal Info reuses that view's id list (copied) instead of
            // querying the database again. A view whose count came from a scalar query has no
            // ColumnIdName, so its copy takes the scalar count instead.
            var existingView = countsForExplorerViews.FirstOrDefault(x => object.Equals(x.Value.Info, info)).Value;
            if (existingView != null)
            {
                result.Value = new BusinessItemCountValueInfo
                {
                    ColumnIdName = existingView.Value.ColumnIdName
                };
                result.Value.AddRange(existingView.Value.ItemIds);
                if (existingView.Value.ColumnIdName.IsEmpty())
                {
                    result.Value.Count = existingView.Value.Count;
                }
                return result;
            }

            // No equal view exists, so the query runs. If its first column is an ID column, the
            // view keeps the ids. Otherwise the first cell is read as a scalar count: one row
            // holding 42 gives Count 42 and no ColumnIdName, and an empty table gives 0.
            var itemsTable = portal.GetTableNoCacheUpdate(info.SQL);
            var firstColumn = itemsTable.Columns.get_Column(0);

            if (!firstColumn.IDColumn)
            {
                result.Value = new BusinessItemCountValueInfo
                {
                    Count = itemsTable.RowCount == 0 ? 0 : itemsTable.GetValueAsInt32(0, firstColumn.Name)
                };
                return result;
            }

            result.Value = new BusinessItemCountValueInfo
            {
                ColumnIdName = firstColumn.Name
            };
            // The kept column name is what ExplorerItemViewRecount later uses to restrict the same
            // query to changed ids.
            result.Value.AddRange(itemsTable.GetTableRows().Select(r => Convert.ToInt64(r[firstColumn.Name])));
            return result;
        }

        /// <summary>
        /// Builds one entry per tag from a query that returns a Tag_ID column and an item id
        /// column.
        /// </summary>
        private Dictionary<long, BusinessItemCountItemInfo> LoadTagFolderViewCounts(IEnumerable<long> keys, BusinessItemCountInfo info, int tagFoldersCountLimit)
        {
            var itemsTable = portal.GetTableNoCacheUpdate(info.SQL);
            Dictionary<long, BusinessItemCountItemInfo> result;

            // When the row count reaches the limit, no ids are kept. Every key reports
            // int.MaxValue and live tag updates are switched off. For example, with a limit of
            // 1000 and 1000 rows, all keys get int.MaxValue. Rows are counted here, not distinct
            // items.
            if (itemsTable.RowCount >= tagFoldersCountLimit )
            {
                result = new Dictionary<long, BusinessItemCountItemInfo>();
                tagFoldersCountersEnabled = false;
                foreach (var key in keys)
                {
                    result.Add(key, new BusinessItemCountItemInfo
                    {
                        Info = info,
                        Value = new BusinessItemCountValueInfo
                        {
                            Count = int.MaxValue
                        }
                    });
                }

                return result;
            }

            // A load below the limit switches live tag updates back on.
            tagFoldersCountersEnabled = true;
            var tagFolders = new Dictionary<long, HashSet<long>>();

            // The query must return a Tag_ID column; without it the load fails before any folder
            // is stored.
            if (!itemsTable.Columns["Tag_ID"])
            {
                throw new ArgumentException("SQL");
            }

            // The item column is the first column that is not Tag_ID. If Tag_ID is the only
            // column, column 0 stays selected, which is Tag_ID itself.
            var countColumn = itemsTable.Columns.get_Column(0);

            var tagIdColumn = itemsTable.Columns.get_Column("Tag_ID");

            for (var i = 0; i < itemsTable.Columns.Count; i++)
            {
                var column = itemsTable.Columns.get_Column(i);
                if (tagIdColumn != column)
                {
                    countColumn = column;
                    break;
                }
            }

            // Groups item ids by tag. The sets drop duplicate rows, so rows (5,10), (5,10), (5,11)
            // give tag 5 the ids {10, 11}.
            for (var i = 0; i < itemsTable.RowCount; i++)
            {
                var tagId = itemsTable.GetValueAsInt64(i, tagIdColumn.Name);
                var itemId = itemsTable.GetValueAsInt64(i, countColumn.Name);
                if (!tagFolders.ContainsKey(tagId))
                {
                    tagFolders.Add(tagId, new HashSet<long>());
                }
                tagFolders[tagId].Add(itemId);
            }

            // Tags returned by the query but not requested are kept in the result too;
            // AddTagFolders reads only the requested keys.
            result = tagFolders.ToDictionary(x => x.Key, x =>
            {
                var item = new BusinessItemCountItemInfo
                {
                    Info = info
                };
                item.Value = new BusinessItemCountValueInfo
                {
                    ColumnIdName = countColumn.Name,
                };
                item.Value.AddRange(x.Value);

                return item;
            });

            // Requested tags with no rows get an empty list that still carries the column name, so
            // later recounts can add ids to them.
            foreach (var key in keys)
            {
                if (!result.ContainsKey(key))
                {
                    result.Add(key, new BusinessItemCountItemInfo
                    {
                        Info = info,
                        Value = new BusinessItemCountValueInfo
                        {
                            ColumnIdName = countColumn.Name
                        }
                    });
                }
            }

            return result;
        }

        public void Init()
        {
            // The flag is set under a lock so that concurrent calls subscribe and start the timer
            // only once per instance.
            lock (typeof(BusinessItemCountManager))
            {
                if (started)
                {
                    return;
                }
                started = true;
            }
            portal.Application.ItemEventUpdated += OnItemEvent;
            portal.Application.ItemEventCreated += OnItemEvent;
            portal.Application.ItemEventDeleted += OnItemEvent;
            // The token source is created before the timer task starts, so Dispose can cancel it.
            refreshCancellationTokenSource = new CancellationTokenSource();
            Task.Factory.StartNew(delegate
            {
                Nortavex.BW2Client.Extensions.TaskExtensions.RunOnTimer(CheckChanges, waitDelaySeconds, refreshCancellationTokenSource.Token);
            });
        }

        private void CheckChanges()
        {
            trace.ExecuteWithTrace(delegate
            {
                // With nothing pending, the tick ends here and the timestamps stay as they are.
                if (changes.IsEmpty())
                {
                    return;
                }

                var now = DateTime.Now;

                // Example: with the last batch at 0 s and an event at 5.5 s, a tick at 6 s waits
                // because the last event was only 0.5 s ago and 6 s is under 10 s. A tick at 10 s
                // proceeds even if events keep arriving. After more than ten seconds without a
                // batch, the first tick sends at once.
                if (((now - lastAddedChange < waitDelaySeconds) || (now - lastCheckedChanges < waitBetweenChecksSeconds)) && (now - lastCheckedChanges < waitLimitSeconds))
                {
                    return;
                }

                // For imported solutions, pending changes are dropped and the event handlers are
                // removed, so the counts stop updating; the timer keeps ticking on an empty map.
                if (portal.IsImportedSolution)
                {
                    changes.Clear();
                    portal.Application.ItemEventUpdated -= OnItemEvent;
                    portal.Application.ItemEventCreated -= OnItemEvent;
                    portal.Application.ItemEventDeleted -= OnItemEvent;
                    return;
                }

                // This takes a snapshot and then removes each id from the map. If a newer event
                // replaced an item between the snapshot and its removal, the newer event is used.
                // Events arriving after the removal stay queued for the next batch.
                var tempChanges = changes.Values.ToArray<ItemEventArgs>();
                for (var index = 0; index < tempChanges.Length; index++)
                {
                    var change = tempChanges[index];
                    if (changes.TryRemove(change.ItemId, out ItemEventArgs actualChange))
                    {
                        if (actualChange != change)
                        {
                            tempChanges[index] = actualChange;
                        }
                    }
                }

                if (!tempChanges.Any())
                {
                    return;
                }

                // The update runs on its own task so the timer callback returns quickly.
                // lastCheckedChanges is stamped without waiting for that task.
                Task.Factory.StartNew(delegate
                {
                    trace.ExecuteWithTrace(delegate
                    {
                        UpdateCountersOnItemChanges(tempChanges);
                    },"UpdateCountersOnItemChanges");
                });

                lastCheckedChanges = now;

            }, "CheckChanges");
        }

        /// <summary>
        /// Pairs each explorer view with the events its Info says it handles, then starts one
        /// recount task per view key.
        /// </summary>
        private void UpdateCountersOnItemChanges(ItemEventArgs[] changes)
        {
            var counterItemChange = new List<CounterItemChange>();

            foreach (var item in countsForExplorerViews)
            {
                foreach (var change in changes.Where(i => item.Value.Info.DoesHandleItemEvent(i)))
                {
                    counterItemChange.Add(new CounterItemChange(item.Key, item.Value.Info, change));
                }
            }

            foreach (var checkItem in counterItemChange.GroupBy(i => i.Key))
            {
                Task.Factory.StartNew(delegate
                {
                    trace.ExecuteWithTrace(delegate
                    {
                        UpdateExplorerItemViewCounter(checkItem.Key, checkItem.Select(i => i.ItemEventArgs));
                    }, "UpdateExplorerItemViewCounter");
                });
            }

            // Tag folder groups run one after another on this task, keyed by the shared query
            // info. Entries with a null view key are dropped before grouping.
            if (!tagFoldersCountersEnabled)
            {
                return;
            }
            foreach (var counterItemChangeGroup in countsForTagFolders.SelectMany(tagFolder => changes.Where(i => tagFolder.Value.Info.DoesHandleItemEvent(i)), (tagFolder, change) => new CounterItemChange(tagFolder.Key, tagFolder.Value.Info, change)).ToList().Where(i => i.ViewKey != null).GroupBy(i => i.ViewKey))
            {
                trace.ExecuteWithTrace(delegate
                {
                    UpdateTagFolderViewCounters(counterItemChangeGroup.Key, counterItemChangeGroup.Select(i => i.ItemEventArgs));
                },"UpdateTagFolderViewCounters");
            }
        }

        /// <summary>
        /// The view may have been removed since the batch was built; in that case nothing is
        /// raised. An event is raised only when the recount reports a change.
        /// </summary>
        private void UpdateExplorerItemViewCounter(object key, IEnumerable<ItemEventArgs> itemEventArgs)
        {
            if (!countsForExplorerViews.TryGetValue(key, out var item))
            {
                return;
            }

            if (!ExplorerItemViewRecount(itemEventArgs, item))
            {
                return;
            }

            OnExplorerViewCountChanged?.Invoke(key, new CountChangedEventArgs(item.Value.Count));
        }

        private void UpdateTagFolderViewCounters(BusinessItemCountInfo key, IEnumerable<ItemEventArgs> itemEventArgs)
        {
            // The filter is lazy and runs again on each enumeration, so the recount and the event
            // loop below each see the dictionary as it is at that moment.
            var tagFolders = countsForTagFolders.Where(x => key.Equals(x.Value.Info));
            if (!tagFolders.Any())
            {
                return;
            }

            if (!TagFolderViewRecount(key, itemEventArgs, tagFolders))
            {
                return;
            }

            // Every folder sharing the query gets an event, including folders whose own count did
            // not change.
            foreach (var tagFolder in tagFolders)
            {
                OnTagFolderCountChanged?.Invoke(tagFolder.Key, new CountChangedEventArgs(tagFolder.Value.Value.Count));
            }
        }

        /// <summary>
        /// Queues the event on the thread pool. The last event per item wins, and the timestamp
        /// pushes CheckChanges' quiet-second wait forward.
        /// </summary>
        private async void OnItemEvent(ItemEventArgs e)
        {
            await Task.Run(() =>
            {
                var key = e.ItemId;
                changes.AddOrUpdate(key, e, (k, v) => e);
                lastAddedChange = DateTime.Now;
            });
        }

        /// <summary>
        /// Narrows a view's query to given ids by appending a condition, so the query is expected
        /// to end inside a WHERE clause. For example, "SELECT ID FROM T WHERE X=1" with column ID
        /// and ids 3 and 7 becomes "SELECT ID FROM T WHERE X=1 AND ID IN (3, 7)".
        /// </summary>
        private string AddItemIdsToQuery(string sql, string columnIdName, IEnumerable<long> itemIds)
        {
            if (string.IsNullOrEmpty(columnIdName))
            {
                throw new ArgumentException("columnIdName");
            }

            return sql + " AND " + columnIdName + " IN (" + string.Join(", ", itemIds) + ")";
        }

        /// <summary>
        /// Inserts the id condition right after the first WHERE that follows the "terpActivities"
        /// text, keeping the original conditions after it. For example, "... terpActivities a WHERE
        /// a.X=1" with ids 3 and 7 becomes "... terpActivities a WHERE ID IN (3, 7) AND  a.X=1".
        /// </summary>
        private string AddTagFolderItemIdsToQuery(string sql, string columnIdName, IEnumerable<long> itemIds)
        {
            if (string.IsNullOrEmpty(columnIdName))
            {
                throw new ArgumentException("columnIdName");
            }
            if (!sql.Contains("terpActivities"))
            {
                throw new ArgumentException("sql");
            }

            var insertAfterIndex = sql.IndexOf("terpActivities", 0) + "terpActivities".Length;
            insertAfterIndex = sql.IndexOf("WHERE", insertAfterIndex) + "WHERE".Length;

            return sql.Substring(0, insertAfterIndex) + " " + columnIdName + " IN (" + string.Join(", ", itemIds) + ") AND " + sql.Substring(insertAfterIndex);
        }

        /// <summary>
        /// Returns true when the view's count changed. A scalar view reruns its whole query and
        /// compares the number. An id view reruns the query restricted to the changed ids: ids
        /// returned belong in the list, and ids not returned do not. The list is patched to match.
        /// </summary>
        private bool ExplorerItemViewRecount(IEnumerable<ItemEventArgs> itemEventArgs, BusinessItemCountItemInfo item)
        {
            if (SkipRecountAfterFailure(itemEventArgs))
            {
                return false;
            }

            try
            {
                if (item.Value.ColumnIdName.IsEmpty())
                {
                    var itemsTable = portal.GetTableNoCacheUpdate(item.Info.SQL);
                    var newCount = itemsTable.RowCount == 0 ? 0 : itemsTable.GetValueAsInt32(0, itemsTable.Columns.get_Column(0).Name);

                    if (item.Value.Count == newCount)
                    {
                        return false;
                    }

                    item.Value.Count = newCount;
                    return true;
                }

                // A nonzero TOP value caps the list. While the list is full, new ids are not
                // added, and a removal forces a full reload because an item beyond the cap may now
                // qualify.
                var topValue = GetTopValue(item.Info.SQL);

                // Distinct keeps each numeric id once in the IN list even if several queued events
                // share it.
                var sql = AddItemIdsToQuery(item.Info.SQL, item.Value.ColumnIdName, itemEventArgs.Select(x => x.ItemId.Id).Distinct());
                var itemsToCheckSet = portal.GetTableNoCacheUpdate(sql).GetTableRows().Select(r => Convert.ToInt64(r[item.Value.ColumnIdName])).ToHashSet();

                var actions = new List<bool>();
                foreach (var e in itemEventArgs)
                {
                    var itemId = e.ItemId.Id;
                    if (!itemsToCheckSet.Contains(itemId))
                    {
                        if (!item.Value.ItemIds.Contains(itemId))
                        {
                            actions.Add(false);
                            continue;
                        }

                        //If items are added topValue will break our code that relies on correct id list.
                        if ((topValue > 0 && item.Value.Count >= topValue))
                        {
                            var oldValue = item.Value.Count;

                            var itemsTable = portal.GetTableNoCacheUpdate(item.Info.SQL);

                            item.Value.Clear();
                            item.Value.AddRange(itemsTable.GetTableRows().Select(r => Convert.ToInt64(r[item.Value.ColumnIdName])));

                            // The full reload already covers every other event in the batch, so
                            // the loop ends here.
                            return !(oldValue == item.Value.Count);
                        }
                        
                        item.Value.Remove(itemId);
                        actions.Add(true);
                        continue;
                    }

                    // An item that matches is added only when the cap is not reached and the item
                    // is not already listed.
                    if ((topValue > 0 && item.Value.Count >= topValue) || item.Value.ItemIds.Contains(itemId))
                    {
                        actions.Add(false);
                        continue;
                    }

                    item.Value.Add(itemId);

                    actions.Add(true);
                }

                return actions.Any(i => i);
            }
            catch
            {
                // Imported solutions rethrow without requeuing. Otherwise the failure time starts
                // the five-second hold and the batch goes back into the pending map before the
                // exception is rethrown.
                if (portal.IsImportedSolution)
                {
                    throw;
                }

                lastFailedViewRecountRequestTime = DateTime.Now;
                foreach (var e in itemEventArgs)
                {
                    changes.AddOrUpdate(e.ItemId, e, (k, i) => e);
                }

                throw;
            }
        }

        /// <summary>
        /// Returns true if any item moved between folders. For each changed item, the tags now
        /// returned by the query are compared with the folders whose lists already hold it.
        /// Example: item 10 listed in folders 5 and 6, with the query returning tags 6 and 7, is
        /// added to folder 7 and removed from folder 5. A returned tag that is not among these
        /// folders is ignored.
        /// </summary>
        private bool TagFolderViewRecount(BusinessItemCountInfo key, IEnumerable<ItemEventArgs> itemEventArgs, IEnumerable<KeyValuePair<long, BusinessItemCountItemInfo>> tagFolders)
        {
            if (SkipRecountAfterFailure(itemEventArgs))
            {
                return false;
            }

            var firstFolder = tagFolders.First();
            // All folders sharing the query use the first folder's id column name.
            var columnIdName = firstFolder.Value.Value.ColumnIdName;
            var wasChanges = false;

            try
            {
                var sql = AddTagFolderItemIdsToQuery(key.SQL, columnIdName, itemEventArgs.Select(x => x.ItemId.Id).Distinct());
                var changedItemsTable = from row in portal.GetTableNoCacheUpdate(sql).GetTableRows()
                    select new
                    {
                        ItemId = Convert.ToInt64(row[columnIdName]),
                        TagId = Convert.ToInt64(row["Tag_ID"])
                    };

                foreach (var e in itemEventArgs)
                {
                    var itemId = e.ItemId.Id;

                    var actualTagsData = changedItemsTable.Where(x => x.ItemId == itemId).Select(x => x.TagId);
                    var behindTagsData = tagFolders.Where(x => x.Value.Value.ItemIds.Contains(itemId)).Select(x => x.Key);

                    var haveBeenAddedToTags = actualTagsData.Except(behindTagsData);
                    var haveBeenRemovedFromTags = behindTagsData.Except(actualTagsData);
                    
                    if (!haveBeenAddedToTags.Any() && !haveBeenRemovedFromTags.Any())
                    {
                        continue;
                    }
                    wasChanges = true;

                    foreach (var tagFolder in tagFolders)
                    {
                        if (haveBeenAddedToTags.Contains(tagFolder.Key))
                        {
                            tagFolder.Value.Value.Add(itemId);
                        }

                        if (haveBeenRemovedFromTags.Contains(tagFolder.Key))
                        {
                            tagFolder.Value.Value.Remove(itemId);
                        }
                    }
                }

                return wasChanges;
            }
            catch
            {
                if (portal.IsImportedSolution)
                {
                    throw;
                }

                // The failure handling mirrors ExplorerItemViewRecount: the hold starts, the batch
                // is requeued and the exception is rethrown.
                lastFailedViewRecountRequestTime = DateTime.Now;
                foreach (var e in itemEventArgs)
                {
                    changes.AddOrUpdate(e.ItemId, e, (k, i) => e);
                }

                throw;
            }
        }

        /// <summary>
        /// Within five seconds of a failed recount, the batch is put back in the pending map and
        /// skipped. Example: a failure at 0 s requeues a batch arriving at 3 s, and a batch at 6 s
        /// runs.
        /// </summary>
        private bool SkipRecountAfterFailure(IEnumerable<ItemEventArgs> itemEventArgs)
        {
            if ((DateTime.Now - lastFailedViewRecountRequestTime < waitBetweenFailedRecountSeconds))
            {
                foreach (var e in itemEventArgs)
                {
                    changes.AddOrUpdate(e.ItemId, e, (k, i) => e);
                }

                return true;
            }

            return false;
        }

        /// <summary>
        /// Finds the number after the first "TOP" token separated by spaces, for example "SELECT
        /// TOP 100 ID ..." or "TOP (100)" gives 100. It returns zero if there is none or it is no
        /// number, and the match is case-sensitive.
        /// </summary>
        private int GetTopValue(string sqlQuery)
        {
            //assuming that sql query string does not break after select keyword
            var keywords = sqlQuery.Trim().Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);

            for (var i = 0; i < keywords.Length; i++)
            {
                if ("TOP".Equals(keywords[i]))
                {
                    // Only parentheses at the ends of the next token are trimmed, so "(100)"
                    // parses but "100," gives 0.
                    return i + 1 < keywords.Length && int.TryParse(keywords[i + 1].Trim('(', ')'), out var top) ? top : 0;
                }
            }

            return 0;
        }
    }
}
