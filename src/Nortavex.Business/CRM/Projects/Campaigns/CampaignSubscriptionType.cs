/*
 * The opt-in level of a campaign subscription: none, single or double.
 */
namespace Nortavex.Business.CRM.Projects.Campaigns
{
    public enum CampaignSubscriptionType
    {
        NoOptIn,
        SingleOptIn,
        DoubleOptIn
    }
}
