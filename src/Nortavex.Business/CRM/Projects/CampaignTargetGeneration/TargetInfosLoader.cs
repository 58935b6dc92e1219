/*
 * Turns caller-supplied item ids into new campaign target descriptors for one campaign, for
 * accounts, account contacts, employees and subscribers. Each public Load…Targets method first
 * reads the BOID of every id from tbw2Items, then the set of ids the campaign already targets from
 * terpCampaignTargets, and walks the input in order. An id of the wrong kind aborts the whole call
 * with ArgumentException, an id already targeted is logged and skipped, and every other id yields
 * a new info object. The Portal given to the constructor serves all queries and, for contacts, the
 * cache lookup of the owning account.
 */
namespace Nortavex.Business.CRM.Projects.CampaignTargetGeneration
{
    using System;
    using System.Collections.Generic;
    using System.Linq;

    using Nortavex.Diagnostics.Extensions;


    using OblaTec.BW2Browser;
    using System.Diagnostics;

    public class TargetInfosLoader
    {
        private readonly Portal portal;

        public TargetInfosLoader(Portal portal)
        {
            this.portal = portal;
        }

        /// <summary>
        /// Returns the ids of the campaign's target rows themselves (CampaignTarget_Id), not the
        /// ids of the items those rows point to.
        /// </summary>
        public IEnumerable<long> LoadExistingTargets(long campaignId)
        {
            return this.LoadExistingTargetsByField(campaignId, "CampaignTarget_Id", new List<string>());
        }

        private IEnumerable<long> LoadExistingAccountTargets(long campaignId)
        {
            // The extra condition keeps only rows without a contact, so an account targeted only
            // through one of its contacts still counts as free for an account target.
            return this.LoadExistingTargetsByField(campaignId, "CampaignTarget_Account_ID", new List<string>
            {
                "CampaignTarget_AccountContact_ID IS NULL"
            });
        }

        private IEnumerable<long> LoadExistingAccountContactTargets(long campaignId)
        {
            return this.LoadExistingTargetsByField(campaignId, "CampaignTarget_AccountContact_ID", new List<string>());
        }

        private IEnumerable<long> LoadExistingEmployeeTargets(long campaignId)
        {
            return this.LoadExistingTargetsByField(campaignId, "CampaignTarget_Personnel_ID", new List<string>());
        }

        private IEnumerable<long> LoadExistingSubscriberTargets(long campaignId)
        {
            return this.LoadExistingTargetsByField(campaignId, "CampaignTarget_CampaignSubscriber_ID", new List<string>());
        }


        /// <summary>
        /// Appends the project and CampaignTarget BOID filters to the caller's list, so each caller
        /// passes a fresh list. For campaign 42 and the account field the query becomes "WHERE
        /// CampaignTarget_AccountContact_ID IS NULL AND CampaignTarget_Project_ID = 42 AND
        /// CampaignTarget_BOID = …", reading one column.
        /// </summary>
        private IEnumerable<long> LoadExistingTargetsByField(long campaignId, string fieldName, ICollection<string> conditions)
        {
            conditions.Add(string.Format("CampaignTarget_Project_ID = {0}", campaignId));
            conditions.Add(string.Format("CampaignTarget_BOID = {0}", Nortavex.Business.Constants.Projects.Objects.CampaignTarget.Id));

            var campaignTargets = this.portal.GetTable(
                "SELECT " + fieldName + " " +
                "FROM terpCampaignTargets " +
                "WHERE " + string.Join(" AND ", conditions));

            // The set collapses rows that repeat the same id; a result with no rows leaves it
            // empty.
            HashSet<long> existingTargets = new HashSet<long>();
            for (int i = 0; i <= campaignTargets.RowCount - 1; i++)
            {
                long targetId = campaignTargets.GetValueAsInt64(i, fieldName);
                existingTargets.Add(targetId);
            }

            return existingTargets;
        }

        /// <summary>
        /// Maps each item id to its BOID. With no ids it returns an empty map without querying,
        /// since "IN ()" is not valid SQL. Ids absent from tbw2Items get no key, so the indexers in
        /// the Load…Targets methods throw KeyNotFoundException for them.
        /// </summary>
        private IDictionary<long, long> GetItemBoids(IEnumerable<long> itemIds)
        {
            Dictionary<long, long> itemBoids = new Dictionary<long, long>();

            if (!itemIds.Any())
                return itemBoids;

            var table = portal.GetTableNoCacheUpdate(
                "SELECT Item_Id, Item_Boid FROM tbw2Items WHERE Item_ID IN (" +
                string.Join(",", itemIds) +
                ")");
            // Each returned row adds one key; an id repeated in the input still yields one row, so
            // Add sees it once.
            for (int i = 0; i < table.RowCount; i++)
                itemBoids.Add(
                    table.GetValueAsInt64(i, "Item_ID"),
                    table.GetValueAsInt64(i, "Item_BOID"));

            return itemBoids;
        }

        public IEnumerable<AccountTargetInfo> LoadAccountTargets(long campaignId, IEnumerable<long> accountIds)
        {
            // accountIds is enumerated here, again for the IN list, and once more in the loop, so
            // a lazy sequence runs several times and must yield the same ids each time.
            var itemBoids = this.GetItemBoids(accountIds);

            var existingTargets = this.LoadExistingAccountTargets(campaignId);

            List<AccountTargetInfo> targets = new List<AccountTargetInfo>();
            foreach (var accountId in accountIds)
            {
                // The kind check runs before the duplicate check, so a wrong id throws even if
                // already targeted, and targets collected so far are discarded.
                if (!Nortavex.Business.Constants.Accounts.Groups.Accounts.IsMember(itemBoids[accountId]))
                    throw new ArgumentException($"Account id [{accountId}] has a wrong boid: [{itemBoids[accountId]}]");

                // existingTargets is read once and not updated in the loop, so an id listed twice
                // in the input and not yet targeted produces two infos.
                if (existingTargets.Any(x => x == accountId))
                {
                    trace.Warning1($"Can not create target from account {accountId} for campaign {campaignId} because it exists already. Skipped.");
                    continue;
                }

                targets.Add(
                    new AccountTargetInfo(accountId));
            }

            return targets;
        }

        public IEnumerable<AccountContactTargetInfo> LoadAccountContactTargets(long campaignId, IEnumerable<long> accountContactIds)
        {
            IDictionary<long, long> itemBoids = this.GetItemBoids(accountContactIds);

            var existingTargets = this.LoadExistingAccountContactTargets(campaignId);

            List<AccountContactTargetInfo> targets = new List<AccountContactTargetInfo>();
            foreach (var accountContactId in accountContactIds)
            {
                if (!Nortavex.Business.Constants.Accounts.Groups.Contacts.IsMember(itemBoids[accountContactId]))
                    throw new ArgumentException($"Contact id [{accountContactId}] has a wrong boid: [{itemBoids[accountContactId]}]");

                if (existingTargets.Any(x => x == accountContactId))
                {
                    trace.Warning1($"Can not create target from contact {accountContactId} for campaign {campaignId} because it exists already. Skipped.");
                    continue;
                }

                // Reads the contact's AccountContact_Account_ID through the portal cache, so each
                // contact target carries both its account and the contact.
                long accountId = this.portal.Cache.GetItemID(accountContactId, "[{AccountContact_Account_ID}]");
                targets.Add(
                    new AccountContactTargetInfo(accountId, accountContactId));
            }

            return targets;
        }

        public IEnumerable<EmployeeTargetInfo> LoadEmployeeTargets(long campaignId, IEnumerable<long> employeeIds)
        {
            IDictionary<long, long> itemBoids = this.GetItemBoids(employeeIds);

            var existingTargets = this.LoadExistingEmployeeTargets(campaignId);

            List<EmployeeTargetInfo> targets = new List<EmployeeTargetInfo>();
            foreach (var employeeId in employeeIds)
            {
                // Employees are checked against the organization employee group, not the account
                // groups.
                if (!Nortavex.Business.Constants.Organization.Groups.Employees.IsMember(itemBoids[employeeId]))
                    throw new ArgumentException($"Employee id [{employeeId}] has a wrong boid: [{itemBoids[employeeId]}]");

                if (existingTargets.Any(x => x == employeeId))
                {
                    trace.Warning1($"Can not create target from employee {employeeId} for campaign {campaignId} because it exists already. Skipped.");
                    continue;
                }

                targets.Add(
                    new EmployeeTargetInfo(employeeId));
            }

            return targets;
        }

        public IEnumerable<SubscriberTargetInfo> LoadSubscriberTargets(long campaignId, IEnumerable<long> subscriberIds)
        {
            IDictionary<long, long> itemBoids = this.GetItemBoids(subscriberIds);

            var existingTargets = this.LoadExistingSubscriberTargets(campaignId);

            List<SubscriberTargetInfo> targets = new List<SubscriberTargetInfo>();
            foreach (var subscriberId in subscriberIds)
            {
                // Subscribers are checked by exact equality with the CampaignSubscriber BOID
                // instead of group membership.
                if (Nortavex.Business.Constants.Projects.Objects.CampaignSubscriber.Id != itemBoids[subscriberId])
                    throw new ArgumentException($"Subscriber id [{subscriberId}] has a wrong boid: [{itemBoids[subscriberId]}]");

                if (existingTargets.Any(x => x == subscriberId))
                {
                    trace.Warning1($"Can not create target from subscriber {subscriberId} for campaign {campaignId} because it exists already. Skipped.");
                    continue;
                }

                targets.Add(
                    new SubscriberTargetInfo(subscriberId));
            }

            return targets;
        }
        /// <summary>
        /// One static TraceSource shared by all instances carries the skip warnings.
        /// </summary>
        private static readonly TraceSource trace = new TraceSource("Business.Activities.Generation");
    }
}
