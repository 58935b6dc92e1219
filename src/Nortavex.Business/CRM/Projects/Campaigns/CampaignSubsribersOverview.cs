/*
 * Handles the delete menu command on the subscriber tree grid. After a Yes answer, it deletes the
 * selected subscriber IDs in a call that BeginInvoke queues on the host form. Each subscriber gets
 * its own transactional script. That script first queues deletion of the subscriber's campaign
 * targets, then its token rows, then a hard delete of the subscriber record, and runs them
 * together. The hourglass and the status progress bar stay visible during the loop and are reset
 * in finally.
 */
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite;
using OblaTec.BusinessSuite.Common;
using Nortavex.BW2Client.Extensions;
using MethodInvoker = System.Windows.Forms.MethodInvoker;

namespace Nortavex.Business.CRM.Projects.Campaigns
{
    public class CampaignSubsribersOverview : BusinessSuiteBase
    {
        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            base.OnControlEvent(sender, e);

            if (e.Name == "MenuItem.DeleteItem" && sender.Name == "TGCampaignSubscribers")
            {
                var selectedSubsriberIds = ((TreeGrid) sender).GetSelectedIDs();

                // An empty selection skips the question, so the user is never asked about deleting
                // nothing.
                if (selectedSubsriberIds.Any() &&
                    Ask(YesNoResult.Yes, "deletecampaignsubscriber", "Delete") == YesNoResult.Yes)
                {
                    Host.GetForm.BeginInvoke(new MethodInvoker(() =>
                            {
                                DeleteSubsribers(selectedSubsriberIds);
                            }
                        ));
                }

                // Set whether or not anything was deleted, including when the user answers No.
                e.Handled = true;
            }
        }

        private void DeleteSubsribers(IEnumerable<long> campaignTargetIds)
        {
            if (!campaignTargetIds.Any())
                return;

            // Materialised once, so Count and the loop do not enumerate the caller's sequence
            // twice.
            var tmpTargetIds = campaignTargetIds.ToList();

            try
            {
                Application.Hourglass();
                Application.StatusProgressVisible = true;
                var cnt = 0;
                var total = tmpTargetIds.Count();
                foreach (var targetId in tmpTargetIds)
                {
                    // Each iteration executes its own script. An exception stops the loop but
                    // leaves subscribers from earlier iterations already deleted.
                    using (var dbs = Portal.CreateTransactionalDBScript())
                    {
                        DeleteSubscriberToDbScript(targetId, dbs);
                        dbs.Execute();
                        cnt++;
                        // With 4 selected, progress is reported as 1 of 4, 2 of 4 and so on, once
                        // after each executed script.
                        UpdateProgressBar(total, cnt, "");
                    }
                }
            }
            catch (LocalizableException ex)
            {
                GetInteractive<IInteractive>().OnException(ex);
                // Rethrown after the interactive handler has seen it, so the finally block still
                // resets the hourglass and the progress bar.
                throw;
            }
            finally
            {
                Application.StatusProgressVisible = false;
                Application.EndHourglass();
            }
        }

        private void DeleteSubscriberToDbScript(long targetId, DBScript dbs)
        {
            // Targets pointing at this subscriber are collected first, so their deletion is queued
            // ahead of the subscriber's own rows in the same script.
            var campaignTargetIdsToBeDeleted =
                Portal.GetTable(
                          $" SELECT CampaignTarget_ID FROM terpCampaignTargets  WHERE CampaignTarget_CampaignSubscriber_ID = {targetId}")
                      .GetTableRows().Select(с => с.AsInt64("CampaignTarget_ID"))
                      .ToList();

            new CampaignTargetDeleteService().DeleteCampaignTargetToDbScript(campaignTargetIdsToBeDeleted, dbs);

            var query =
                $@"SELECT CampaignSubscriber_ID AS Item_ID, CampaignSubscriber_BOID  AS Item_BOID
FROM terpCampaignSubscribers 
WHERE CampaignSubscriber_ID = {targetId}";

            var queryCampaignSubscriberTokens = $@"DELETE FROM terpCampaignSubscriberTokens 
WHERE CampaignSubscriberToken_Item_ID = {targetId}";

            var dtStore = Portal.GetTableNoCacheUpdate(query);
            dbs.AddSQL(queryCampaignSubscriberTokens);

            var dInfo = Portal.CreateDeleteInfo(null);
            // Marks the delete as hard. Every row read for this ID is added before
            // PerformDeleteInfo queues it into the caller's script, which executes it.
            dInfo.HardDelete = true;
            for (var i = 0; i < dtStore.RowCount; i++)
            {
                var id = dtStore.GetValueAsInt64(i, "Item_ID");
                var boId = dtStore.GetValueAsInt64(i, "Item_BOID");

                dInfo.DeleteItem(id, boId);
            }

            Portal.PerformDeleteInfo(dInfo, dbs);
        }
    }
}
