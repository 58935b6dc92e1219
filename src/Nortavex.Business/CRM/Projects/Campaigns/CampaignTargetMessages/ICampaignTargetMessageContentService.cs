/*
 * Builds email content either for a campaign target message or for a subscription token message.
 */
using Nortavex.Business.Common;

namespace Nortavex.Business.CRM.Projects.Campaigns.CampaignTargetMessages
{
    public interface ICampaignTargetMessageContentService
    {
        EmailMessageContent GetMessageContent(CampaignTargetMessageSource source);
        EmailMessageContent GetMessageContent(SubscriptionTokenMessageSource source);
    }
}
