/*
 * Switches the campaign targets of an account, an account contact or a personnel record between
 * active and inactive inside a caller's DBScript. Each public method builds a SELECT of target ids
 * whose active flag differs from the wanted value and passes it to one shared routine. That
 * routine opens each target item, changes it and saves it into the script. When activating, it
 * then appends a conditional check to the script that compares the number of active confirmed or
 * bounced targets with a license maximum.
 */
using System.Linq;

using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Global;

using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants.Projects.Objects;

using static OblaTec.BW2Global.BW2GlobalModule;

namespace Nortavex.Business.CRM.Projects.Campaigns
{
    public class CampaignTargetActivationService : ICampaignTargetActivationService
    {
        public void SetAccountActive(DBScript dbs, long accountId, bool isActive)
        {
            // Only rows whose flag differs are selected, so a repeated call finds nothing and
            // changes nothing. The LEFT JOIN keeps targets without a contact. Targets that have a
            // contact pass only when that contact is active or when the rendered isActive value
            // equals 0.
            var whereSql = $@"WHERE CampaignTarget_Account_ID = {accountId} 
AND CampaignTarget_Active <> {CDBStr(isActive)} 
AND (CampaignTarget_AccountContact_ID IS NULL OR AccountContact_Active = 1 OR 0 = {CDBStr(isActive)})";
            var sqlSelect = $@"SELECT CampaignTarget_ID 
FROM terpCampaignTargets 
LEFT OUTER JOIN terpAccountsContacts ON CampaignTarget_AccountContact_ID = AccountContact_ID " + whereSql;

            SetCampaignTargetsActive(dbs, sqlSelect, isActive);
        }

        public void SetAccountContactActive(DBScript dbs, long accountContactId, bool isActive)
        {
            // The account is read through the portal cache, and nothing is changed while that
            // account is inactive.
            var accountId = dbs.Portal.Cache.GetItemID(accountContactId, "[{AccountContact_Account_ID}]");
            if (!dbs.Portal.Cache.GetItemBoolean(accountId, "[{Account_Active}]"))
            {
                return;
            }

            var whereSql = $@"WHERE CampaignTarget_AccountContact_ID = {accountContactId} AND CampaignTarget_Active <> {CDBStr(isActive)}";
            var sqlSelect = $@"SELECT CampaignTarget_ID FROM terpCampaignTargets " + whereSql;

            SetCampaignTargetsActive(dbs, sqlSelect, isActive);
        }

        public void SetPersonnelActive(DBScript dbs, long personnelId, bool isActive)
        {
            var whereSql = $@"WHERE CampaignTarget_Personnel_ID = {personnelId} AND CampaignTarget_Active <> {CDBStr(isActive)}";
            var sqlSelect = $@"SELECT CampaignTarget_ID FROM terpCampaignTargets " + whereSql;

            SetCampaignTargetsActive(dbs, sqlSelect, isActive);
        }

        /// <summary>
        /// Ids are loaded first and each target is then edited as a business item, so the item's
        /// own save logic runs instead of a bulk UPDATE.
        /// </summary>
        private void SetCampaignTargetsActive(DBScript dbs, string sqlSelect, bool isActive)
        {
            var campaignTargetIds = dbs.Portal.GetTableNoCacheUpdate(sqlSelect).GetTableRows().Select(x => x.AsInt64("CampaignTarget_ID")).ToArray();
            if (!campaignTargetIds.Any())
            {
                return;
            }

            foreach (var campaignTargetId in campaignTargetIds)
            {
                CampaignTarget openCampaignTarget = null;
                try
                {
                    openCampaignTarget = dbs.Portal.OpenTypedItem<CampaignTarget>(campaignTargetId, Constants.Projects.Objects.CampaignTarget.Id);
                    // Activation sets the flag directly, while deactivation goes through
                    // CampaignTarget.Deactivate.
                    if (isActive)
                    {
                        openCampaignTarget.Properties["CampaignTarget_Active"].Value = true;
                    }
                    else
                    {
                        openCampaignTarget.Deactivate();
                    }
                    openCampaignTarget.SaveAndCloseToDBScript(dbs);
                }
                finally
                {
                    // Closes the item even when opening, changing or saving throws. The exception
                    // still ends the loop, leaving later ids unprocessed.
                    BusinessItem.CloseItemIfOpen(openCampaignTarget);
                }
            }

            // This is reached only when at least one id was found, so an empty selection adds no
            // license check.
            AddCampaignTargetNumberCheck(dbs, isActive);
        }

        /// <summary>
        /// Only activation can push the count over the limit, so deactivation returns before adding
        /// anything.
        /// </summary>
        private void AddCampaignTargetNumberCheck(DBScript dbs, bool isActive)
        {
            if (!isActive)
            {
                return;
            }

            // int.MaxValue from the license checker is treated as no limit, and no check is added.
            var maxCampaignTargetsCount = ClientLicenseChecker.Instance.GetMaxModuleCalsByModule(45);
            if (maxCampaignTargetsCount == int.MaxValue)
            {
                return;
            }

            // The check is wrapped in an IF on UpdatedCampaignTargets being non-empty and runs
            // under the mark ReachedMaximumNumberOfCampaignTargets. The mark is reset to an empty
            // string before END IF.
            dbs.AddIf(DBCondition.NonEmpty, "UpdatedCampaignTargets");
            dbs.AddMark("ReachedMaximumNumberOfCampaignTargets");
            // HAVING returns a row only when the count exceeds the cap. For example, with a cap of
            // 500, 501 active confirmed or bounced targets give one row and the Empty check fails.
            dbs.AddCheck(CheckType.Empty, $@"SELECT 1 
FROM terpCampaignTargets 
WHERE CampaignTarget_Active = 1  
AND CampaignTarget_SubscriptionStatus IN ({(int)CampaignTargetSubscriptionStatus.SubscriptionConfirmed}, {(int)CampaignTargetSubscriptionStatus.Bounced})
HAVING COUNT(1) > {maxCampaignTargetsCount}");
            dbs.AddMark(string.Empty);
            dbs.AddEndIf();
        }
    }
}
