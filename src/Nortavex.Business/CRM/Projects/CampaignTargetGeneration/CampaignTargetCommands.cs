/*
 * Carries queued campaign-target commands as plain data, and copies existing campaign targets into
 * another campaign. CopyTargets works in batches of ten, each batch in one transactional DB script
 * with server events suppressed and automatic cache updates off. For each target the source item
 * is opened read-only, and an existence query over its account, contact and personnel ids plus the
 * destination campaign is built. The copy is placed between AddIf and AddEndIf so that it is
 * guarded by that query. Progress goes to the callback after each batch.
 */
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using static Nortavex.Business.Constants.Projects;
using Nortavex.Business.CRM.Projects.Campaigns;
using Nortavex.ObjectModel;

namespace Nortavex.Business.CRM.Projects.CampaignTargetGeneration
{
    /// <summary>
    /// The command classes here hold values only and contain no logic.
    /// </summary>
    public class QueueCreateCampaignTargetsCommand
    {
        public long CampaignId { get; set; }

        public CampaignTargetType CampaignTargetType { get; set; }

        public long StatusId { get; set; }

        public bool FinishNotificationEnabled { get; set; }

        public long[] TargetItemIds { get; set; }
    }

    public class QueueCopyCampaignTargetsCommand
    {
        public long CampaignId { get; set; }

        public long[] TargetIds { get; set; }
    }

    public class QueueUpdateCampaignTargetStatusCommand
    {
        public long StatusId { get; set; }

        public long[] TargetIds { get; set; }
    }

    public class QueueDeleteCampaignTargetsCommand
    {
        public long[] TargetIds { get; set; }
    }

    public class CampaignTargetCopyingService
    {
        private readonly Portal portal;

        public CampaignTargetCopyingService(Portal portal)
        {
            this.portal = portal;
        }

        /// <summary>
        /// The returned count is the number of ids handed to scripts, not the number of targets
        /// created. Example: 23 ids give batches of 10, 10 and 3, progress of 10, 20 and 23, and a
        /// return of 23. An empty list runs no batch, never calls the handler and returns 0.
        /// </summary>
        public int CopyTargets(long campaignId, IEnumerable<long> targetIds, System.Action<string> statusUpdateHandler)
        {
            // Materialized first, so Count and the later Take and Skip work on a fixed snapshot of
            // the caller's sequence.
            IEnumerable<long> remainingTargetIds = targetIds.ToList();
            var batchSize = 10;
            var processed = 0;
            var totalCount = remainingTargetIds.Count();
            while (remainingTargetIds.Any())
            {
                using (var dbs = portal.CreateTransactionalDBScript())
                {
                    dbs.SuppressServerEvents = true;
                    dbs.AutomaticCacheUpdate = false;
                    foreach (var targetId in remainingTargetIds.Take(batchSize))
                    {
                        CopyIfNotExistsToDBScript(dbs, campaignId, targetId);
                    }

                    dbs.Execute();
                }

                remainingTargetIds = remainingTargetIds.Skip(batchSize).ToArray();
                // Min caps the last batch at the total, so the message never reports more items
                // than exist.
                processed = System.Math.Min(processed + batchSize, totalCount);
                statusUpdateHandler($"Creating campaign targets. Processed {processed} / {totalCount} items");
            }

            return processed;
        }

        /// <summary>
        /// The new target takes all values from the source item, and then its campaign link is
        /// replaced so it belongs to campaignId.
        /// </summary>
        protected void CopyToDbScript(DBScript dbs, long campaignId, BusinessItem sbi)
        {
            var bi = dbs.Portal.CreateItem(Objects.CampaignTarget.Guid, false);
            bi.CopyFrom(sbi);
            bi.Properties["CampaignTarget_Project_ID"].Value = campaignId;
            bi.SaveAndCloseToDBScript(dbs, false);
        }

        protected void CopyIfNotExistsToDBScript(DBScript dbs, long campaignId, long targetId)
        {
            var sbi = this.portal.OpenItem(targetId, BusinessItem.OpenStyle.OpenReadOnly);
            try
            {
                var existanceConditions = GetExistanceSqlConditions(sbi);
                // Enumerable.Append returns a new sequence, hence the reassignment; the campaign
                // condition limits the check to the destination campaign.
                existanceConditions = existanceConditions.Append(
                    $"CampaignTarget_Project_ID = {campaignId}");

                // Example: account 42 with empty contact and personnel, copied to campaign 7,
                // gives "WHERE CampaignTarget_Account_ID = 42 AND CampaignTarget_AccountContact_ID
                // IS NULL  AND CampaignTarget_Personnel_ID IS NULL  AND CampaignTarget_Project_ID
                // = 7".
                var existanceQuery =
                    "SELECT 1 FROM terpCampaignTargets \r\n" +
                    $"                WHERE {string.Join(" AND ", existanceConditions)}";
                dbs.AddIf(
                    OblaTec.BW2Global.DBCondition.Empty,
                    existanceQuery);
                CopyToDbScript(dbs, campaignId, sbi);
                dbs.AddEndIf();
            }
            finally
            {
                // The source item is closed even when building the script throws; by then
                // CopyToDbScript has already copied its values into the new item.
                if (!BusinessItem.IsNullOrClosed(sbi))
                {
                    sbi.Close();
                }
            }
        }

        private IEnumerable<string> GetExistanceSqlConditions(BusinessItem sbi)
        {
            return
                new List<string>
                {
                    GetFieldCheck(sbi, "CampaignTarget_Account_ID"),
                    GetFieldCheck(sbi, "CampaignTarget_AccountContact_ID"),
                    GetFieldCheck(sbi, "CampaignTarget_Personnel_ID")
                };
        }

        /// <summary>
        /// Empty properties become IS NULL because an "= NULL" comparison never matches in SQL;
        /// otherwise the value is written as a 64-bit integer.
        /// </summary>
        private string GetFieldCheck(BusinessItem sbi, string fieldName)
        {
            if (sbi.Properties[fieldName].IsEmpty)
            {
                return fieldName + " IS NULL ";
            }

            return fieldName + " = " + sbi.Properties[fieldName].ValueAsInt64;
        }
    }
}
