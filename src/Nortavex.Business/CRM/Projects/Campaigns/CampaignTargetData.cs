/*
 * Plain data holder for one campaign target: campaign id, target and subscriber identifiers, email
 * and phone numbers, language and subscription status, with no behaviour of its own.
 */
using Nortavex.ObjectModel;

namespace Nortavex.Business.CRM.Projects.Campaigns
{
    public class CampaignTargetData
    {
        public long CampaignId { get; set; }
        public ItemUniqueId TargetUniqueId { get; set; }
        public ItemUniqueId SubscriberUniqueId { get; set; }
        public string Email { get; set; }
        public string PhoneNumber { get; set; }
        public string MobilePhoneNumber { get; set; }
        public long LanguageId { get; set; }
        public CampaignTargetSubscriptionStatus SubscriptionStatus { get; set; }
    }
}
