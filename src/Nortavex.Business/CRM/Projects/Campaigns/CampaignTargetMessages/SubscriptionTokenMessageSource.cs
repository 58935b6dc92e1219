/*
 * Carries the language and related item used to build a subscription token message.
 */
using Nortavex.ObjectModel;

namespace Nortavex.Business.CRM.Projects.Campaigns.CampaignTargetMessages
{
    public class SubscriptionTokenMessageSource
    {
        public int LanguageNumber { get; set; }

        public ItemUniqueId RelatedItemUniqueId { get; set; }
    }
}
