/*
 * Deactivates, in batches, every campaign target whose subscription status is confirmed, bounced
 * or cancellation-confirmed, and reports progress to a background process. The ids are loaded once
 * up front. Each batch of up to 1000 gets one UPDATE that ends the targets and sets them Inactive,
 * plus one subscription log entry per target, all in its own transaction. Cancellation is checked
 * only between batches, so a batch that has started completes.
 */
using System.Collections.Generic;
using System.Linq;

using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;

using Nortavex.BW2Client.Extensions;
using Nortavex.ObjectModel;

using static OblaTec.BW2Global.BW2GlobalModule;

namespace Nortavex.Business.CRM.Projects.Campaigns
{
    public class CampaignTargetDeactivationService
    {
        private readonly Portal portal;

        public CampaignTargetDeactivationService(Portal portal)
        {
            this.portal = portal;
        }

        public void DeactivateAllCampaignTargets(IBackgroundProcess backgroundProcess, IInteractive interactive)
        {
            var campaignTargetIds = LoadCampaignTargetsToDeactivate();
            var total = campaignTargetIds.Count;
            var pageSize = 1000;
            var index = 0;

            // With no targets, progress goes straight to 100 with a nothing-to-process message,
            // and no transaction is opened.
            if (total == 0)
            {
                backgroundProcess.OnProgressChanged(new ProgressEventArgs(100, new LocalizableMessage("NothingToProcess", "Nothing to process")));
                return;
            }

            while (campaignTargetIds.Any() && !backgroundProcess.CancellationToken.IsCancellationRequested)
            {
                var currentItems = campaignTargetIds.Take(pageSize).ToArray();
                using (var db = portal.CreateTransactionalDBScript())
                {
                    // Both end dates and the status-change date use the database server's GETDATE.
                    // The initiator is the current user's display name. The IN list is the
                    // string.Join of the batch's ItemUniqueId values.
                    var updateCampaignTargetSql = $@"UPDATE terpCampaignTargets SET
CampaignTarget_DateEnd = GETDATE(),
CampaignTarget_DateEndConfirmed = GETDATE(),
CampaignTarget_SubscriptionStatus = {(int)CampaignTargetSubscriptionStatus.Inactive},
CampaignTarget_DateSubscriptionStatusChanged = GETDATE(),
CampaignTarget_SubscriptionStatusChangeInitiator = {CDBStr(portal.User.DisplayName)}
WHERE CampaignTarget_ID IN ({ string.Join(",", currentItems) })";

                    db.AddSQL(updateCampaignTargetSql);
                    foreach (var item in currentItems)
                    {
                        // Each log entry is queued into the same script as the UPDATE, so a
                        // batch's status change and its log entries commit together.
                        CampaignTarget.AddToSubscriptionLog(
                            db,
                            item,
                            CampaignTargetSubscriptionStatus.Inactive,
                            portal.User.DisplayName
                        );
                    }

                    // If a batch throws, it leaves the loop, while batches executed earlier stay
                    // committed.
                    db.Execute();
                }

                index += currentItems.Length;
                // Skip rebuilds the remaining list on each pass. For example, 2500 ids run as
                // 1000, 1000 and 500, reporting 1000, 2000 and 2500 of 2500.
                campaignTargetIds = campaignTargetIds.Skip(pageSize).ToList();
                backgroundProcess.OnProgressChanged(new ProgressEventArgs(index, total, string.Empty));
            }

            // This message is also sent after cancellation, with index showing how many ids were
            // processed.
            backgroundProcess.OnProgressChanged(new ProgressEventArgs(index, total, new LocalizableMessage("Finished", "Finished")));
        }

        private List<ItemUniqueId> LoadCampaignTargetsToDeactivate()
        {
            // Joins the item table so each ItemUniqueId carries the id, the BOID and the Guid. The
            // active flag is not part of the filter.
            var sqlSelect = $@"SELECT CampaignTarget_ID, CampaignTarget_BOID, Item_Guid
FROM terpCampaignTargets
INNER JOIN tbw2Items ON Item_ID = CampaignTarget_ID
WHERE CampaignTarget_SubscriptionStatus IN
({(int)CampaignTargetSubscriptionStatus.SubscriptionConfirmed},{(int)CampaignTargetSubscriptionStatus.Bounced}, {(int)CampaignTargetSubscriptionStatus.CancellationConfirmed})";
            var rows = portal.GetTable(sqlSelect).GetTableRows();

            return rows
                .Select(r => new ItemUniqueId(
                    r.AsInt64("CampaignTarget_ID"),
                    r.AsInt64("CampaignTarget_BOID"),
                    r.AsString("Item_Guid")
               ))
               .ToList();
        }
    }
}
