/*
 * Deletes campaign targets one by one through the portal and reports progress every tenth item and
 * once more at the end.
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
    public class CampaignTargetDeletionService
    {
        private readonly Portal portal;

        public CampaignTargetDeletionService(Portal portal)
        {
            this.portal = portal;
        }

        public int DeleteTargets(IEnumerable<long> targetIds, Action<string> statusUpdateHandler)
        {
            // Copying the ids into a list enumerates the input only once, so the count and the
            // loop see the same items.
            var processedObjectsToDelete = new List<long>(targetIds);
            var objectProcessed = 0;
            var totalObjectsToProcess = processedObjectsToDelete.Count();
            foreach (var objectId in processedObjectsToDelete)
            {
                portal.DeleteItem(objectId, Objects.CampaignTarget.Id, null, null);
                objectProcessed++;

                // Every tenth deletion sends a progress message.
                if (objectProcessed % 10 == 0)
                {
                    statusUpdateHandler($@"Deleting campaign targets. Processed {objectProcessed} / {totalObjectsToProcess} items");
                }
            }

            // This final report covers counts that are not multiples of ten; e.g. 25 ids report
            // 10, 20 and then 25, and empty input reports 0 / 0.
            statusUpdateHandler($@"Deleting campaign targets. Processed {objectProcessed} / {totalObjectsToProcess} items");

            return totalObjectsToProcess;
        }
    }
}
