/*
 * An extension on a business object id that returns its campaign target type. It tests account
 * group membership, then contact group, then employee group, and then equality with the campaign
 * subscriber object id, in that order. The first match wins, and an id that matches none of them
 * throws ArgumentException.
 */
using System;

namespace Nortavex.Business.CRM.Projects.Campaigns
{
    public static class CampaignTargetTypeExtensions
    {
        public static CampaignTargetType ConvertRelatedItemToCampaignTargetType(this long boid)
        {
            if (Constants.Accounts.Groups.Accounts.IsMember(boid))
            {
                return CampaignTargetType.Account;
            }
            if (Constants.Accounts.Groups.Contacts.IsMember(boid))
            {
                return CampaignTargetType.AccountContact;
            }
            else if (Constants.Organization.Groups.Employees.IsMember(boid))
            {
                return CampaignTargetType.Employee;
            }
            else if (boid == Constants.Projects.Objects.CampaignSubscriber.Id )
            {
                return CampaignTargetType.CampaignSubscriber;
            }
            else
            {
                throw new ArgumentException(string.Format("Cannot find campaign target type for releated item boid {0}", boid));
            }
        }
    }
}
