/*
 * Turns campaign target ids into data providers for activity generation and generates a single
 * activity for one target. GetDataForTargetAcconts loads the targets, requires that they all
 * belong to one campaign, briefly opens that campaign, and rejects the whole set if any target's
 * subscription is not active. GenerateActivity builds and executes the activity in a transactional
 * script, then performs any detached serial letters.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Infos;
using System.Collections.Generic;
using System.Linq;
using Nortavex.Business.Activities.Generation.Common;
using Nortavex.Business.Activities.Generation.GenerationStates;
using Nortavex.Business.Activities.Generation.GenerationStates.DataProviders;
using Nortavex.Business.Activities.Generation.Templates;
using Nortavex.Business.CRM.Projects.Campaigns;

namespace Nortavex.Business.Activities.Generation
{
    /// <summary>
    /// Class that controlls the generation of a single or multiple activities for a campaign.
    /// </summary>
    public class CampaignGeneratorController : ActivityGeneratorController
    {
        public CampaignGeneratorController(Portal portal, long templateControllerID) : base(portal, templateControllerID, 0)
        {
        }
        protected IReadOnlyList<IDataProvider> GetDataForTargetAcconts(IEnumerable<long> campaignTargetIds)
        {
            // An empty id set is rejected here, before any data is loaded.
            if(!campaignTargetIds.Any())
            {
                throw new System.ArgumentException("No campaign target ids");
            }
            var targetsData = CampaignTarget.LoadCampaignTargetData(portal, campaignTargetIds);

            // Single throws if the loaded targets span more than one campaign or none were loaded.
            var campaignId = targetsData.Select(x => x.CampaignId).Distinct().Single();
            var campaign = portal.OpenTypedItem<Campaign>(campaignId, Constants.Projects.Objects.Campaign.Id, BusinessItem.OpenStyle.Normal);
            try
            {
                var subscriptionMode = campaign.CampaignSubscriptionType;
            }
            finally
            {
                // Closing in finally releases the opened campaign even if reading its subscription
                // type throws.
                BusinessItem.CloseItemIfOpen(campaign);
            }
            var providers = new List<IDataProvider>();
            foreach (CampaignTargetData campaignTargetData in targetsData)
            {
                ProjectAccountDataProvider param = new ProjectAccountDataProvider(this.portal, campaignTargetData);
                // One inactive target aborts the whole call, so no providers are returned for the
                // other targets either.
                if (!IsSubscriptionActive(campaignTargetData))
                {
                    var lmsg = new Nortavex.LocalizableMessage("CampaignTargetSubscriptionInactive",
                        "Campaign [{campaignId:Medium}] with subscription mode Double-Opt-In does not allow generation for target [{target}]. Confirmation has either not been provided or has been revoked");
                    lmsg.SetId("campaignId", campaignId);
                    lmsg.SetString("target", param.ToString());
                    throw new Nortavex.LocalizableException(lmsg);
                }
                providers.Add(param);
            }
            return providers;
        }

        private bool IsSubscriptionActive(CampaignTargetData campaignTargetData)
        {
            // Only Undefined and SubscriptionConfirmed count as active; any other status is
            // rejected.
            return campaignTargetData.SubscriptionStatus == CampaignTargetSubscriptionStatus.Undefined ||
                   campaignTargetData.SubscriptionStatus == CampaignTargetSubscriptionStatus.SubscriptionConfirmed;
        }

        public override void GenerateActivity(long campaignTargetId)
        {
            List<string> serialDocumentGuids = new List<string>();
            using (DBScript dbs = this.portal.CreateTransactionalDBScript())
            {
                // Loading happens inside the using block, so an inactive subscription throws
                // before anything is added to the script.
                var targetData = GetDataForTargetAcconts(new[] { campaignTargetId }).Single();
                var baseState = GetGenerationState(templateSelector.TemplateBusinessObjectId, targetData);
                IActivityTemplate activityTemplate = templateSelector.GetTemplate(baseState.LanguageId);

                GenerationResult generationResult = CallGenerateActivity(baseState, activityTemplate, dbs);
                if(generationResult.DetachedSerialLetterGuids.Count > 0)
                {
                    serialDocumentGuids.AddRange(generationResult.DetachedSerialLetterGuids);
                }
                dbs.Execute();
            }
            // Serial letters run after the script has been executed and disposed, so none are
            // performed if Execute throws.
            var genUtil = new GenerationUtilities();
            foreach (string docGuid in serialDocumentGuids)
            {
                genUtil.PerfromSerialLetter(docGuid);
            }
        }
    }
}
