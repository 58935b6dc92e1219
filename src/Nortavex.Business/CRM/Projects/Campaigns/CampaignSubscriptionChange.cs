/*
 * Marks whether a campaign subscription starts or ends.
 */
namespace Nortavex.Business.CRM.Projects.Campaigns
{
    public enum CampaignSubscriptionChange
    {
        Start,
        End
    }
}
