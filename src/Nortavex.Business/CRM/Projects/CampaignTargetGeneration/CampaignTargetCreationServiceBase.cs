/*
 * Creates campaign target items for one campaign in batches of ten, each batch built and executed
 * in its own transactional DB script. The public CreateTargets asks the subclass to load typed
 * targets through LoadTargets and then opens the campaign read-only for the whole run. For each
 * target, CreateIfNotExistsToDBScript wraps the statements from CreateToDbScript in a conditional
 * block. The condition is an existence query built from the subclass's GetExistanceSqlConditions
 * plus the campaign id. FillProperties lets the subclass set its type-specific fields, and the
 * campaign is closed in a finally block even if a batch throws.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Global;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using Nortavex.Business.CRM.Projects.Campaigns;
using static Nortavex.Business.Constants.Projects;

namespace Nortavex.Business.CRM.Projects.CampaignTargetGeneration
{
    public abstract class CampaignTargetCreationServiceBase<T> where T : TargetInfo
    {
        protected readonly Portal portal;

        public CampaignTargetCreationServiceBase(Portal portal)
        {
            this.portal = portal;
        }

        public int CreateTargets(long campaignId, long statusId, IEnumerable<long> targetItemIds, Action<string> statusUpdateHandler)
        {
            var targetsToCreate = this.LoadTargets(campaignId, targetItemIds);
            CreateTargets(campaignId, statusId, targetsToCreate, statusUpdateHandler);
            // The count comes from the loaded targets, so it equals what LoadTargets returned
            // rather than the number of ids passed in.
            return targetsToCreate.Count();
        }

        private void CreateTargets(long campaignId, long statusId, IEnumerable<T> targetsToCreate, Action<string> statusUpdateHandler)
        {
            // Ten targets per transactional script; a failing batch stops the loop, and batches
            // already executed are not repeated.
            var batchSize = 10;

            var targetsToProcessTotal = 0;
            var targetCount = targetsToCreate.Count();
            var campaign = portal.OpenTypedItem<Campaign>(campaignId, Objects.Campaign.Id, BusinessItem.OpenStyle.OpenReadOnly);
            try
            {
                // Each pass re-checks the remaining sequence, which is the original one with the
                // processed batches skipped, so the loop ends once every loaded target has been
                // handed to a script.
                while (targetsToCreate.Any())
                {
                    using (var dbc = portal.CreateTransactionalDBScript())
                    {
                        // These settings are applied before any statements are added, so they
                        // cover every insert in the batch.
                        dbc.SuppressServerEvents = true;
                        dbc.AutomaticCacheUpdate = false;
                        foreach (var target in targetsToCreate.Take(batchSize))
                        {
                            this.CreateIfNotExistsToDBScript(dbc, campaign, statusId, target);
                        }

                        dbc.Execute();
                    }

                    targetsToCreate = targetsToCreate.Skip(batchSize);

                    // The total is capped at the real count, e.g. 23 targets report 10, 20 and
                    // then 23 rather than 30.
                    targetsToProcessTotal = Math.Min(targetsToProcessTotal + batchSize, targetCount);
                    statusUpdateHandler($@"Creating campaign targets. Processed {targetsToProcessTotal} / {targetCount} items");
                }
            }
            finally
            {
                // This runs whether the loop finishes or throws, so the read-only campaign is
                // never left open.
                BusinessItem.CloseItemIfOpen(campaign);
            }
        }

        protected void CreateToDbScript(DBScript dbs, Campaign campaign, long statusId, T target)
        {
            // A new CampaignTarget item is created under the campaign; it is only written when the
            // script executes.
            var uploadedFile = campaign.CreateItem(Objects.CampaignTarget.Guid, false);

            uploadedFile.Properties["CampaignTarget_Project_ID"].Value = campaign.ID;
            // A status id of 0 means the status dimension is left unset.
            if (statusId != 0)
            {
                uploadedFile.Properties["CampaignTarget_Status_Dimension_ID"].Value = statusId;
            }

            this.FillProperties(uploadedFile, target);

            // Saving into the script instead of directly means the insert only happens when the
            // caller executes the script, inside the same transaction as the rest of the batch.
            uploadedFile.SaveAndCloseToDBScript(dbs, false);
        }

        protected void CreateIfNotExistsToDBScript(DBScript dbs, Campaign campaign, long statusId, T target)
        {
            var conditions = this.GetExistanceSqlConditions(target);
            // The campaign id condition limits the existence check to this campaign, so the same
            // account or contact can still become a target of other campaigns.
            conditions = conditions.Append($"CampaignTarget_Project_ID = {campaign.ID}");
            var sql = $@"SELECT 1 FROM terpCampaignTargets 
                WHERE {string.Join(" AND ", conditions)}";

            // AddIf and AddEndIf bracket the insert statements, so the existence query decides at
            // execution time whether they run.
            dbs.AddIf(DBCondition.Empty, sql);
            this.CreateToDbScript(dbs, campaign, statusId, target);
            dbs.AddEndIf();
        }

        /// <summary>
        /// Set property values for the given object and connect object if necessary
        /// </summary>
        protected abstract void FillProperties(BusinessItem bi, T target);

        /// <summary>
        /// The SQL condition to check if target already exists
        /// </summary>
        protected abstract IEnumerable<string> GetExistanceSqlConditions(T target);

        protected abstract IEnumerable<T> LoadTargets(long campaignId, IEnumerable<long> targetIds);
    }
}
