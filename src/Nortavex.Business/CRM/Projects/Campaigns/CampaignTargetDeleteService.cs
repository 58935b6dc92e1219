/*
 * Queues into a caller's DBScript the hard delete of the given campaign targets, together with the
 * activities and documents linked to them through their project-account column. Item ids and BOIDs
 * are read immediately. The generation-row DELETE and the item deletions run only when the caller
 * executes the script.
 */
using System.Collections.Generic;
using System.Linq;

using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;

namespace Nortavex.Business.CRM.Projects.Campaigns
{
    public class CampaignTargetDeleteService
    {
        public void DeleteCampaignTargetToDbScript(List<long> campaignTargetIds, DBScript dbs)
        {
            // All three queries return Item_ID and Item_BOID in the same shape, so one loop can
            // feed every row to the delete info. The order is activities, documents, then the
            // targets themselves.
            var sqlSelectIDandGuids = new string[]
            {
                @"SELECT Activity_ID AS Item_ID, Activity_BOID AS Item_BOID
FROM terpActivities 
INNER JOIN terpCampaignTargets ON CampaignTarget_ID = Activity_ProjectAccount_ID 
WHERE terpCampaignTargets.CampaignTarget_ID  IN ("+ string.Join(",",campaignTargetIds)+")",
                @"SELECT Document_ID AS Item_ID, Document_BOID  AS Item_BOID
FROM terpDocuments 
INNER JOIN terpCampaignTargets ON CampaignTarget_ID = Document_ProjectAccount_ID 
WHERE terpCampaignTargets.CampaignTarget_ID  IN ("+ string.Join(",",campaignTargetIds)+")",
                @"SELECT CampaignTarget_ID AS Item_ID, CampaignTarget_BOID  AS Item_BOID
FROM terpCampaignTargets 
WHERE terpCampaignTargets.CampaignTarget_ID  IN ("+ string.Join(",",campaignTargetIds)+")"
            };
            // Generation rows are added to the script before the item deletions, so they are
            // removed ahead of the targets they reference.
            var sqlScripts = new[]
            {
                @"DELETE FROM terpCampaignGeneration 
WHERE CampaignGeneration_CampaignTarget_ID IN (" + string.Join(",", campaignTargetIds) + ")"
            };

            var t = dbs.Portal.GetTablesNoCacheUpdate(sqlSelectIDandGuids);

            foreach (var sqlScript in sqlScripts)
            {
                dbs.AddSQL(sqlScript);
            }

            // A single hard-delete info collects every item from all three result tables.
            var infos = dbs.Portal.CreateDeleteInfo(null);
            infos.HardDelete = true;

            for (int i = 0; i < t.Length; i++)
            {
                for (int j = 0; j < t[i].RowCount; j++)
                {
                    long id = t[i].GetValueAsInt64(j, "Item_ID");
                    long boId = t[i].GetValueAsInt64(j, "Item_BOID");
                    infos.DeleteItem(id, boId);
                }
            }
            // The collected deletions are added to the caller's script instead of running on their
            // own.
            dbs.Portal.PerformDeleteInfo(infos, dbs);
        }
    }
}
