/*
 * Declares bulk operations on campaign targets that take item or target id lists: create, create
 * or update, delete, and copy into a campaign. Every method receives a callback for
 * ProgressEventArgs, and the create calls also take a status id and a target type.
 */
using System.Collections.Generic;

namespace Nortavex.Business.CRM.Projects.CampaignTargetGeneration
{
    public interface ICampaignTargetService
    {
        void CreateOrUpdateTargets(long campaignId, long statusId, Projects.Campaigns.CampaignTargetType targetType, IEnumerable<long> targetItemIds, System.Action<ProgressEventArgs> progressChange);
        void CreateTargets(long campaignId, long statusId, Projects.Campaigns.CampaignTargetType targetType, IEnumerable<long> targetItemIds, System.Action<ProgressEventArgs> progressChange);
        void DeleteTargets(IEnumerable<long> targetIds, System.Action<ProgressEventArgs> progressChange);
        void CopyTargets(long campaignId, IEnumerable<long> targetIds, System.Action<ProgressEventArgs> progressChange);
    }
}
