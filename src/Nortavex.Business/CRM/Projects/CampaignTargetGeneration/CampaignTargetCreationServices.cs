/*
 * Specializes a shared campaign-target creation base for four kinds of target: accounts, account
 * contacts, employees and subscribers. Each subclass supplies three hooks. The first fills a new
 * target item's key fields from a loaded info record. The second gives the SQL conditions that
 * identify an existing target of the same kind. The third loads the target infos for a campaign
 * and the requested ids through a fresh TargetInfosLoader on the service's portal.
 */
using System.Collections.Generic;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.ObjectModel;

namespace Nortavex.Business.CRM.Projects.CampaignTargetGeneration
{
    public class CampaignAccountTargetCreationService : CampaignTargetCreationServiceBase<AccountTargetInfo>
    {
        public CampaignAccountTargetCreationService(Portal portal)
            : base(portal)
        {
        }

        /// <summary>
        /// Only the account id is set; the contact and personnel fields of the new target are left
        /// alone here.
        /// </summary>
        protected override void FillProperties(BusinessItem bi, AccountTargetInfo target)
        {
            bi.Properties["CampaignTarget_Account_ID"].Value = target.AccountId;
        }

        /// <summary>
        /// The contact IS NULL condition keeps an account-level target apart from contact-level
        /// targets of the same account; AccountId 42 yields " CampaignTarget_Account_ID = 42" and
        /// "CampaignTarget_AccountContact_ID IS NULL".
        /// </summary>
        protected override IEnumerable<string> GetExistanceSqlConditions(AccountTargetInfo target)
        {
            return
                new List<string>
                {
                    $" " +
                        $"CampaignTarget_Account_ID = {target.AccountId}",
                    "CampaignTarget_AccountContact_ID IS NULL"
                };
        }

        /// <summary>
        /// Each call builds a new TargetInfosLoader over this service's portal, and every subclass
        /// below follows the same pattern.
        /// </summary>
        protected override IEnumerable<AccountTargetInfo> LoadTargets(long campaignId, IEnumerable<long> targetIds)
        {
            var loader = new TargetInfosLoader(this.portal);
            return loader.LoadAccountTargets(campaignId, targetIds);
        }
    }

    public class CampaignAccountContactTargetCreationService : CampaignTargetCreationServiceBase<AccountContactTargetInfo>
    {
        public CampaignAccountContactTargetCreationService(Portal portal)
            : base(portal)
        {
        }

        /// <summary>
        /// Both ids are filled, so a contact target also records its account.
        /// </summary>
        protected override void FillProperties(BusinessItem bi, AccountContactTargetInfo target)
        {
            bi.Properties["CampaignTarget_Account_ID"].Value = target.AccountId;
            bi.Properties["CampaignTarget_AccountContact_ID"].Value = target.AccountContactId;
        }

        /// <summary>
        /// Unlike the account service, only the contact id is checked; the account id written by
        /// FillProperties plays no part in the condition.
        /// </summary>
        protected override IEnumerable<string> GetExistanceSqlConditions(AccountContactTargetInfo target)
        {
            return
                new List<string>
                {
                    $" " +
                        $"CampaignTarget_AccountContact_ID = {target.AccountContactId}"
                };
        }

        protected override IEnumerable<AccountContactTargetInfo> LoadTargets(long campaignId, IEnumerable<long> targetIds)
        {
            var loader = new TargetInfosLoader(this.portal);
            return loader.LoadAccountContactTargets(campaignId, targetIds);
        }
    }

    public class CampaignEmployeeTargetCreationService : CampaignTargetCreationServiceBase<EmployeeTargetInfo>
    {
        public CampaignEmployeeTargetCreationService(Portal portal)
            : base(portal)
        {
        }

        /// <summary>
        /// EmployeeId is stored in the Personnel_ID column.
        /// </summary>
        protected override void FillProperties(BusinessItem bi, EmployeeTargetInfo target)
        {
            bi.Properties["CampaignTarget_Personnel_ID"].Value = target.EmployeeId;
        }

        /// <summary>
        /// Example: EmployeeId 15 gives " CampaignTarget_Personnel_ID = 15"; the account and
        /// contact columns are not checked.
        /// </summary>
        protected override IEnumerable<string> GetExistanceSqlConditions(EmployeeTargetInfo target)
        {
            return
                new List<string>
                {
                    $" " +
                        $"CampaignTarget_Personnel_ID = {target.EmployeeId}"
                };
        }

        protected override IEnumerable<EmployeeTargetInfo> LoadTargets(long campaignId, IEnumerable<long> targetIds)
        {
            var loader = new TargetInfosLoader(this.portal);
            return loader.LoadEmployeeTargets(campaignId, targetIds);
        }
    }

    public class CampaignSubscriberTargetCreationService : CampaignTargetCreationServiceBase<SubscriberTargetInfo>
    {
        public CampaignSubscriberTargetCreationService(Portal portal)
            : base(portal)
        {
        }

        /// <summary>
        /// subscriberId is stored in the CampaignSubscriber_ID column.
        /// </summary>
        protected override void FillProperties(BusinessItem bi, SubscriberTargetInfo target)
        {
            bi.Properties["CampaignTarget_CampaignSubscriber_ID"].Value = target.subscriberId;
        }

        /// <summary>
        /// A single condition on the subscriber id; no other target column is checked.
        /// </summary>
        protected override IEnumerable<string> GetExistanceSqlConditions(SubscriberTargetInfo target)
        {
            return
                 new List<string>
                {
                    $" " +
                        $"CampaignTarget_CampaignSubscriber_ID = {target.subscriberId}"
                };
        }

        /// <summary>
        /// Loads subscriber infos through LoadSubscriberTargets for the campaign and the requested
        /// ids.
        /// </summary>
        protected override IEnumerable<SubscriberTargetInfo> LoadTargets(long campaignId, IEnumerable<long> targetIds)
        {
            var loader = new TargetInfosLoader(this.portal);
            return loader.LoadSubscriberTargets(campaignId, targetIds);
        }
    }
}
