/*
 * Queues campaign target work as background jobs instead of doing it inline. Create, delete and
 * copy requests are split into batches of 1000 ids, and each batch becomes one serialized command
 * object. AddCommand writes that command as a job under one shared job code. CreateOrUpdateTargets
 * first looks up targets the campaign already has. It queues creation only for the new item ids
 * and a single status update for the existing ones. An optional progress callback is called after
 * each batch is queued.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using Newtonsoft.Json;
using OblaTec.BW2Global;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.JobEngine;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.CRM.Projects.Campaigns;
using static Nortavex.Business.Constants.Projects;

namespace Nortavex.Business.CRM.Projects.CampaignTargetGeneration
{
    public class CampaignTargetService : ICampaignTargetService
    {
        /// <summary>
        /// All command types are queued under this single job code; the command's type name inside
        /// the job parameters tells them apart.
        /// </summary>
        private const string CreateCampaignTargetJobCode = "CreateCampaignTargetCollective";

        private readonly Portal portal;
        private readonly int batchSize;

        public CampaignTargetService(Portal portal)
        {
            this.portal = portal;
            // Each queued job carries at most 1000 ids.
            this.batchSize = 1000;
        }

        public void CreateOrUpdateTargets(long campaignId, long statusId, CampaignTargetType targetType, IEnumerable<long> targetItemIds, Action<ProgressEventArgs> progressChange)
        {
            // filter out already created targets
            var existingTargetIdsSql = $@"SELECT CampaignTarget_ID, COALESCE(CampaignTarget_AccountContact_ID, CampaignTarget_Account_ID) AS Item_ID
FROM terpCampaignTargets
WHERE CampaignTarget_Project_ID = {campaignId}";
            if (targetType == CampaignTargetType.Account)
            {
                // Requiring a null contact id restricts the match to account-level targets, so a
                // contact target on the same account does not hide the account.
                existingTargetIdsSql += @"
AND CampaignTarget_AccountContact_ID IS NULL
AND CampaignTarget_Account_ID IN (" + string.Join(",", targetItemIds) + ")";
            }
            else if (targetType == CampaignTargetType.AccountContact)
            {
                existingTargetIdsSql += @"
AND CampaignTarget_AccountContact_ID IN  (" + string.Join(",", targetItemIds) + ")";
            }
            else
            {
                // Unsupported target types fail here, before any job is queued.
                throw new NotSupportedException();
            }

            var existingTargetIds = portal.GetTable(existingTargetIdsSql)
                .GetTableRows()
                .Select(r => (CampaignTargetId: r.AsInt64("CampaignTarget_ID"), ItemId: r.AsInt64("Item_ID")))
                .ToList();

            // Only item ids with no matching existing target are passed on; the filter is lazy and
            // is evaluated while the batches are taken.
            CreateTargetCreationJobs(campaignId, statusId, targetType, targetItemIds
                .Where(id => !existingTargetIds.Any(x => x.ItemId == id)), progressChange);

            // The status update is queued even when no target exists yet, in which case it carries
            // an empty id array.
            AddCommand(new QueueUpdateCampaignTargetStatusCommand
            {
                StatusId = statusId,
                TargetIds = existingTargetIds.Select(x => x.CampaignTargetId).ToArray(),
            });
        }

        public void CreateTargets(long campaignId, long statusId, CampaignTargetType targetType, IEnumerable<long> targetItemIds, Action<ProgressEventArgs> progressChange)
        {
            CreateTargetCreationJobs(campaignId, statusId, targetType, targetItemIds, progressChange);
        }

        private void CreateTargetCreationJobs(long campaignId, long statusId, CampaignTargetType targetType, IEnumerable<long> targetItemIds, Action<ProgressEventArgs> progressChange)
        {

            var targetItemsCount = targetItemIds.Count();
            var processedItemsCount = 0;

            // Empty input queues no job and never calls the progress callback.
            while (targetItemIds.Any())
            {
                var targetIdsToCreate = targetItemIds.Take(batchSize).ToList();
                targetItemIds = targetItemIds.Skip(batchSize);

                // The last-batch flag is true only when nothing remains after this batch, so only
                // the final job gets FinishNotificationEnabled.
                CreateTargetCreationJob(campaignId, statusId, targetType, targetIdsToCreate, !targetItemIds.Any());

                // Progress is capped at the total, e.g. 2500 ids report 1000, 2000 and then 2500.
                processedItemsCount = Math.Min(processedItemsCount + batchSize, targetItemsCount);

                if (progressChange != null)
                {
                    progressChange(new ProgressEventArgs(processedItemsCount, targetItemsCount, string.Empty));
                }
            }
        }

        private void CreateTargetCreationJob(long campaignId, long statusId, CampaignTargetType targetType, IEnumerable<long> targetItemIds, bool lastBatch)
        {
            AddCommand(new QueueCreateCampaignTargetsCommand
            {
                CampaignId = campaignId,
                CampaignTargetType = targetType,
                StatusId = statusId,
                TargetItemIds = targetItemIds.ToArray(),
                FinishNotificationEnabled = lastBatch
            });
        }

        public void DeleteTargets(IEnumerable<long> targetIds, Action<ProgressEventArgs> progressChange)
        {
            var targetCount = targetIds.Count();
            var processedItemsCount = 0;

            // Same batching as creation: one delete job per 1000 ids, with progress capped at the
            // total.
            while (targetIds.Any())
            {
                var targetIdsToCreate = targetIds.Take(batchSize).ToList();
                targetIds = targetIds.Skip(batchSize);

                CreateTargetDeletionJob(targetIdsToCreate);

                processedItemsCount = Math.Min(processedItemsCount + batchSize, targetCount);

                if (progressChange != null)
                {
                    progressChange(new ProgressEventArgs(processedItemsCount, targetCount, string.Empty));
                }
            }
        }

        private void CreateTargetDeletionJob(IEnumerable<long> targetIds)
        {
            AddCommand(new QueueDeleteCampaignTargetsCommand
            {
                TargetIds = targetIds.ToArray(),
            });
        }

        public void CopyTargets(long campaignId, IEnumerable<long> targetIds, Action<ProgressEventArgs> progressChange)
        {
            var targetCount = targetIds.Count();
            var processedItemsCount = 0;

            // Same batching as creation, with one copy job per 1000 ids into the target campaign.
            while (targetIds.Any())
            {
                var targetIdsToCreate = targetIds.Take(batchSize).ToList();
                targetIds = targetIds.Skip(batchSize);

                CreateTargetCopyJob(campaignId, targetIdsToCreate, !targetIds.Any());

                processedItemsCount = Math.Min(processedItemsCount + batchSize, targetCount);

                if (progressChange != null)
                {
                    progressChange(new ProgressEventArgs(processedItemsCount, targetCount, string.Empty));
                }
            }
        }

        private void CreateTargetCopyJob(long campaignId, IEnumerable<long> targetIds, bool lastBatch)
        {
            AddCommand(new QueueCopyCampaignTargetsCommand
            {
                CampaignId = campaignId,
                TargetIds = targetIds.ToArray(),
            });
        }

        /// <summary>
        /// Each command gets its own transactional script and a job named with a fresh GUID. The
        /// single parameter maps the command's type name to its compact JSON, and the job is queued
        /// under the current user's id.
        /// </summary>
        public void AddCommand(object command)
        {
            using (var dbs = portal.CreateTransactionalDBScript())
            {
                JobEngine.AddJobToDBScript(
                    dbs,
                    CampaignTargetService.CreateCampaignTargetJobCode,
                    Guid.NewGuid().ToString(),
                    new NameValueCollection
                    {
                        { command.GetType().Name, Newtonsoft.Json.JsonConvert.SerializeObject(command, Newtonsoft.Json.Formatting.None) },
                    },
                    this.portal.User.ID,
                    string.Empty);

                dbs.Execute();
            }
        }
    }
}
