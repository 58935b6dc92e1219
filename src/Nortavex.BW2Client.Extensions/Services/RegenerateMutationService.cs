/*
 * Repairs the mutation and cache-update bookkeeping of business objects. The constructor sorts the
 * configured business-object IDs into two lists: those that track mutations without cached
 * properties, and those that track mutations with them. ScanningDatabase and every regeneration
 * step read these two lists. RegenerateMutations runs a fixed sequence. It purges data of BOIDs
 * that have no row in tbw2Streams, deletes orphaned mutations and cache updates, inserts missing
 * rows with mutation type 0, and finally sets each item's version from its newest mutation.
 * ScanningDatabase counts what similar conditions would touch and changes nothing.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading;

namespace Nortavex.BW2Client.Extensions.Services
{
    public class RegenerateMutationService : IRegenerateMutationService
    {
        /// <summary>
        /// All progress messages of the repair steps are written to this trace source.
        /// </summary>
        private static readonly TraceSource trace = new TraceSource("Portal.Cache.Update");

        private readonly Portal portal;
        /// <summary>
        /// IDs that track mutations and have no cached properties; filled once in the constructor
        /// and never changed afterwards.
        /// </summary>
        private readonly List<long> boids;
        /// <summary>
        /// IDs that track mutations and do have cached properties; disjoint from boids, because
        /// each configuration entry lands in at most one list.
        /// </summary>
        private readonly List<long> boidsCacheRelevant;

        public RegenerateMutationService(Portal portal)
        {
            this.portal = portal;
            (boids, boidsCacheRelevant) = GetAppropriateBoidsForRegeneration();
        }

        /// <summary>
        /// Progress is reported at 10, 40 and 70 percent only. The order matters: removing dead
        /// data first keeps mutations from being regenerated for items about to be deleted, and
        /// RegenerateItemVersion must run last because it reads MAX(Mutation_ID), including the
        /// rows just inserted.
        /// </summary>
        public void RegenerateMutations(Action<ProgressEventArgs> progressChange, CancellationToken cancellationToken)
        {
            progressChange?.Invoke(new ProgressEventArgs(10, "Delete Business objects ..."));
            DeleteDeletedBusinessObjects(cancellationToken);
            progressChange?.Invoke(new ProgressEventArgs(40, "Delete Mutations ..."));
            DeleteMutations(cancellationToken);
            progressChange?.Invoke(new ProgressEventArgs(70, "Regenerate mutations ..."));
            // Every regenerated mutation and cache update gets type 0; it is turned into a string
            // because it is spliced directly into the SQL text.
            byte createMutationType = 0;
            string mutationType = createMutationType.ToString();
            RegenerateMissingMutations(mutationType, cancellationToken);
            // Non-cached items got mutations with Mutation_CacheRelated 0 in the step above; the
            // cached BOIDs follow here and in the next call, and since the two lists are disjoint
            // no item gets both.
            RegenerateMissingCacheUpdates(mutationType, cancellationToken);
            RegenerateMissingCachedMutation(mutationType, cancellationToken);
            RegenerateItemVersion(cancellationToken);
        }

        /// <summary>
        /// All five counts run in one transactional script, and the result set is read only after
        /// the script is disposed.
        /// </summary>
        public MutatationScanningData ScanningDatabase()
        {
            ResultSet rs = null;
            using (var dbs = portal.CreateTransactionalDBScript())
            {
                // Adds 50 minutes to the script's existing timeout, while each single command is
                // limited to 30 seconds.
                dbs.Timeout += 50 * 60 * 1000;
                dbs.AddCommandTimeout(30 * 1000);
                // Same condition as the first delete in DeleteMutations: mutations whose BOID has
                // no row in tbw2Streams.
                dbs.AddSelect("invalidObjects", @"
SELECT COUNT(Mutation_ID) cnt
FROM tbw2Mutations
WHERE
Mutation_Item_BOID NOT IN (SELECT Stream_ID FROM tbw2Streams)");
                // Same condition as the second delete in DeleteMutations: mutations of items that
                // no longer exist, with type 2 rows excluded.
                dbs.AddSelect("deletedItems", @"
SELECT COUNT(Mutation_ID) cnt
FROM tbw2Mutations
WHERE
Mutation_Type <> 2
AND NOT EXISTS (SELECT Item_ID FROM tbw2Items WHERE Item_ID = Mutation_Item_ID)");
                // An empty type list is written as "IN (NULL)", which matches no row, so its
                // count is 0.
                dbs.AddSelect("mutationBoidCount", $@"
SELECT COUNT(*) cnt
FROM tbw2Items
WHERE Item_BOID IN ({(boids.Count > 0 ? string.Join(", ", boids) : "NULL")})
AND NOT EXISTS (SELECT Mutation_ID FROM tbw2Mutations WHERE Mutation_Item_ID = Item_ID AND Mutation_Item_BOID <> 0)");
                // Same count as mutationBoidCount, but for the cache-relevant list; an empty list
                // again becomes "IN (NULL)" and yields 0.
                dbs.AddSelect("mutationBoidsCacheRelevantCount", $@"
SELECT COUNT(*) cnt
FROM tbw2Items
WHERE Item_BOID IN ({(boidsCacheRelevant.Count > 0 ? string.Join(", ", boidsCacheRelevant) : "NULL")})
AND NOT EXISTS (SELECT Mutation_ID FROM tbw2Mutations WHERE Mutation_Item_ID = Item_ID AND Mutation_Item_BOID <> 0)");
                // Counts item rows, not distinct BOIDs, whereas DeleteDeletedBusinessObjects
                // groups by BOID.
                dbs.AddSelect("deletedItemsCount", $@"
SELECT COUNT(*) cnt
FROM tbw2Items 
WHERE Item_BOID NOT IN (SELECT Stream_ID FROM tbw2Streams)");
                rs = dbs.Execute();
            }
            // The casts unbox, so every count must come back as a boxed int, which is the type SQL
            // Server's COUNT returns.
            return new MutatationScanningData()
            {
                TotalDeleteMutationCount = (int)rs.GetValue("invalidObjects") + (int)rs.GetValue("deletedItems"),
                MutationBoidCount = (int)rs.GetValue("mutationBoidCount"),
                MutationBoidsCacheRelevantCount = (int)rs.GetValue("mutationBoidsCacheRelevantCount"),
                DeletedItemsCount = (int)rs.GetValue("deletedItemsCount"),
            };
        }

        /// <summary>
        /// Runs three kinds of batch delete, each checking cancellation before it starts; rows
        /// deleted by an earlier call stay deleted if a later one throws.
        /// </summary>
        private void DeleteMutations(CancellationToken cancellationToken)
        {
            trace.TraceInformation("Delete mutations for invalid business objects and not exist in tbw2Streams");
            BatchDelete("tbw2Mutations", "Mutation_Item_BOID NOT IN (SELECT Stream_ID FROM tbw2Streams)", cancellationToken);

            trace.TraceInformation("Delete mutations history of deleted business object items except delete");
            // Type 2 mutations are kept even when their item is gone; all other types of a missing
            // item are removed.
            BatchDelete("tbw2Mutations", "(Mutation_Type <> 2 AND NOT EXISTS (SELECT Item_ID FROM tbw2Items WHERE Item_ID = Mutation_Item_ID))", cancellationToken);

            trace.TraceInformation("Delete no longer cached businessobjects' cacheupdates");
            // Items in boids have no cached properties, so their cache updates are dropped, one
            // batch delete per BOID; an empty list deletes nothing.
            foreach (long boid in boids)
            {
                BatchDelete("tbw2CacheUpdates", $"CacheUpdate_Item_BOID={boid}", cancellationToken);
            }
        }

        /// <summary>
        /// Throws a plain OperationCanceledException that does not carry the token; work already
        /// executed by earlier scripts is not rolled back.
        /// </summary>
        private void CheckCancellation(CancellationToken cancellationToken)
        {
            if (cancellationToken.IsCancellationRequested)
            {
                throw new OperationCanceledException();
            }
        }

        /// <summary>
        /// Example: a TrackMutations value of at least LastMutationOnly with CachedProperties "X"
        /// goes to boidsCacheRelevant; the same with CachedProperties empty or whitespace goes to
        /// boids; a lower TrackMutations value goes to neither list.
        /// </summary>
        private (List<long> boids, List<long> boidsCacheRelevant) GetAppropriateBoidsForRegeneration()
        {
            List<long> boids = new List<long>();
            List<long> boidsCacheRelevant = new List<long>();
            foreach (BusinessObjectInfo info in portal.ConfigurationInfo.BusinessObjectInfos)
            {
                if (info == null)
                {
                    // A null entry ends the scan, so entries after it are not classified at all.
                    break;
                }

                if (info.TrackMutations >= OblaTec.BW2Global.TrackMutationType.LastMutationOnly)
                {
                    if (!string.IsNullOrWhiteSpace(info.CachedProperties))
                    {
                        boidsCacheRelevant.Add(info.ID);
                    }
                    else
                    {
                        boids.Add(info.ID);
                    }
                }
            }

            return (boids, boidsCacheRelevant);
        }

        /// <summary>
        /// Finds each BOID that still has items but no row in tbw2Streams. For each one, it deletes
        /// that BOID's rows from the qualifying configured tables in one transaction, then
        /// batch-deletes its mutations and cache updates.
        /// </summary>
        private void DeleteDeletedBusinessObjects(CancellationToken cancellationToken)
        {
            Table boidList = portal.GetTableNoCacheUpdate(@"
SELECT Item_BOID
FROM tbw2Items
WHERE Item_BOID NOT IN (SELECT Stream_ID FROM tbw2Streams)
GROUP BY Item_BOID 
");
            if (boidList.RowCount > 0)
            {
                trace.TraceInformation($"Detected {boidList.RowCount} deleted BusinessObjects.");
                string[] sqlTables = portal.ConfigurationInfo.GetTableNames();
                foreach (var row in DataTableProviderHelper.GetTableRows(boidList))
                {
                    long boid = row.AsInt64("Item_BOID");
                    trace.TraceInformation($"Scanning {sqlTables.Length} database tables for items of BOID={boid}");
                    using (var dbs = portal.CreateTransactionalDBScript())
                    {
                        // Each BOID's script gets 5 more minutes overall and 5 minutes per
                        // command.
                        dbs.Timeout += 5 * 60 * 1000;
                        dbs.AddCommandTimeout(5 * 60 * 1000);
                        foreach (string tableName in sqlTables)
                        {
                            // A cancel here throws before Execute, so the DELETEs queued for this
                            // BOID are discarded, while BOIDs finished earlier stay deleted.
                            CheckCancellation(cancellationToken);
                            DatabaseTableInfo tableInfo = portal.ConfigurationInfo.GetTableInfo(tableName);
                            // A table qualifies only if it names a BOID column and the
                            // configuration indexer for that table and column returns true.
                            if (!string.IsNullOrEmpty(tableInfo.BOIDColumn) && portal.ConfigurationInfo[tableName, tableInfo.BOIDColumn])
                            {
                                dbs.AddSQL($"DELETE FROM {tableName} WHERE {tableInfo.BOIDColumn} = {boid}");
                            }
                        }

                        // All DELETEs for this BOID run together, so they succeed or fail as a
                        // unit.
                        dbs.Execute();
                    }

                    trace.TraceInformation($"Delete mutations for deleted business object BOID={boid}");
                    // Mutations and cache updates are removed after the transaction, through
                    // separate non-transactional batch deletes.
                    BatchDelete("tbw2Mutations", $"Mutation_Item_BOID = {boid}", cancellationToken);

                    trace.TraceInformation($"Delete cache updates for deleted business object BOID={boid}");
                    BatchDelete("tbw2CacheUpdates", $"CacheUpdate_Item_BOID = {boid}", cancellationToken);
                }
            }
        }

        /// <summary>
        /// For each non-cached BOID, inserts one mutation for every item that has no mutation at
        /// all, stamped with the current session and user and with Mutation_CacheRelated 0; each
        /// BOID runs in its own transaction.
        /// </summary>
        private void RegenerateMissingMutations(string mutationType, CancellationToken cancellationToken)
        {
            trace.TraceInformation("Regenerate missing mutations for non-cached data");
            foreach (long boid in boids)
            {
                CheckCancellation(cancellationToken);
                ExecuteTransactionalSqlQuery($@"
                    INSERT INTO tbw2Mutations
                        (Mutation_Item_ID, Mutation_Item_BOID, Mutation_Session_ID, Mutation_CacheRelated, Mutation_Type, Mutation_User_ID)
                        SELECT Item_ID, Item_BOID, {portal.SessionID}, 0, {mutationType}, {portal.User.ID}
                        FROM tbw2Items
                        WHERE Item_BOID={boid} AND NOT EXISTS (SELECT Mutation_ID FROM tbw2Mutations WHERE Mutation_Item_ID = Item_ID)
                ");
            }
        }

        /// <summary>
        /// For each cache-relevant BOID, adds a cache update for every item that has none yet;
        /// items that already have one are left alone.
        /// </summary>
        private void RegenerateMissingCacheUpdates(string mutationType, CancellationToken cancellationToken)
        {
            trace.TraceInformation("Regenerate missing cache updates");
            foreach (long boid in boidsCacheRelevant)
            {
                CheckCancellation(cancellationToken);
                ExecuteTransactionalSqlQuery($@"
                    INSERT INTO tbw2CacheUpdates
                        (CacheUpdate_Item_ID, CacheUpdate_Item_BOID, CacheUpdate_MutationType)
                        SELECT Item_ID, Item_BOID, {mutationType}
                        FROM tbw2Items
                        WHERE Item_BOID={boid} AND NOT EXISTS (SELECT CacheUpdate_Item_ID FROM tbw2CacheUpdates WHERE CacheUpdate_Item_ID = Item_ID)
                ");
            }
        }

        /// <summary>
        /// Mirrors RegenerateMissingMutations for the cache-relevant BOIDs, marking the new rows
        /// with Mutation_CacheRelated 1.
        /// </summary>
        private void RegenerateMissingCachedMutation(string mutationType, CancellationToken cancellationToken)
        {
            trace.TraceInformation("Regenerate missing mutations for cached data");
            foreach (long boid in boidsCacheRelevant)
            {
                CheckCancellation(cancellationToken);
                ExecuteTransactionalSqlQuery($@"
                    INSERT INTO tbw2Mutations
                        (Mutation_Item_ID, Mutation_Item_BOID, Mutation_Session_ID, Mutation_CacheRelated, Mutation_Type, Mutation_User_ID)
                        SELECT Item_ID, Item_BOID, {portal.SessionID}, 1, {mutationType}, {portal.User.ID}
                        FROM tbw2Items
                        WHERE Item_BOID={boid} AND NOT EXISTS (SELECT Mutation_ID FROM tbw2Mutations WHERE Mutation_Item_ID = Item_ID)
                ");
            }
        }

        /// <summary>
        /// Sets Item_Version to the highest Mutation_ID of each item; an item with no mutation gets
        /// NULL, since MAX over no rows yields NULL.
        /// </summary>
        private void RegenerateItemVersion(CancellationToken cancellationToken)
        {
            trace.TraceInformation("Regenerate item versions");
            foreach (long boid in boidsCacheRelevant)
            {
                CheckCancellation(cancellationToken);
                ExecuteTransactionalSqlQuery($"UPDATE tbw2Items SET Item_Version = (SELECT MAX(Mutation_ID) FROM tbw2Mutations WHERE Mutation_Item_ID = Item_ID) WHERE Item_BOID={boid}");
            }

            foreach (long boid in boids)
            {
                CheckCancellation(cancellationToken);
                ExecuteTransactionalSqlQuery($"UPDATE tbw2Items SET Item_Version = (SELECT MAX(Mutation_ID) FROM tbw2Mutations WHERE Mutation_Item_ID = Item_ID) WHERE Item_BOID={boid}");
            }
        }

        /// <summary>
        /// Every call uses its own transaction, so a failure undoes only that statement: 50 extra
        /// minutes overall and 30 seconds per command.
        /// </summary>
        private void ExecuteTransactionalSqlQuery(string sql)
        {
            using (var dbs = portal.CreateTransactionalDBScript())
            {
                dbs.Timeout += 50 * 60 * 1000;
                dbs.AddCommandTimeout(30 * 1000);
                dbs.AddSQL(sql);
                dbs.Execute();
            }
        }

        private void BatchDelete(string tableName, string condition, CancellationToken cancellationToken)
        {
            // An empty condition would leave nothing after WHERE in the generated DELETE, so it is
            // rejected up front.
            if (string.IsNullOrEmpty(condition))
            {
                throw new ArgumentException("Condition is null or empty");
            }

            CheckCancellation(cancellationToken);

            using (var dbs = portal.CreateDBScript())
            {
                dbs.Timeout += 5 * 60 * 1000;
                // Cache updates are switched off for this script, so the deletes themselves do not
                // trigger cache updates.
                dbs.AutomaticCacheUpdate = false;
                dbs.AddCommandTimeout(5 * 60 * 1000);
                // This SELECT sets @@ROWCOUNT to 1, so the WHILE loop below runs its first pass.
                dbs.AddSQL("SELECT 'Starting'");
                // Deletes up to 1000 rows per pass until a pass deletes none; for example, 2500
                // matching rows take passes of 1000, 1000, 500 and 0.
                dbs.AddSQL($@"WHILE @@ROWCOUNT <> 0 DELETE TOP (1000) FROM {tableName} WHERE {condition}");
                dbs.Execute();
            }
        }
    }
}
