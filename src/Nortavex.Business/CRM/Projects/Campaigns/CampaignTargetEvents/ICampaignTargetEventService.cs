/*
 * Queues campaign subscription events onto a DBScript supplied by the caller: start, end, and a
 * token request for a subscriber and an email address.
 */
using OblaTec.BW2Browser.Database;

using Nortavex.ObjectModel;

namespace Nortavex.Business.CRM.Projects.Campaigns.CampaignTargetEvents
{
    public interface ICampaignTargetEventService
    {
        void QueueSubscriptionStartedToDBScript(DBScript dbs, CampaignTargetEventSource target);
        void QueueSubscriptionEndedToDBScript(DBScript dbs, CampaignTargetEventSource target);
        void QueueSubscriptionTokenRequestedToDBScript(DBScript dbs, ItemUniqueId subscriberUniqueId, string email);
    }
}
