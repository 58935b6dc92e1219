/*
 * Queues campaign subscription notifications as background jobs written into a database script
 * supplied by the caller. Subscription start and end calls turn a CampaignTargetEventSource into a
 * QueueCampaignTargetMessageCommand, and token requests build a
 * QueueSubscriptionTokenMessageCommand. Both kinds are serialized to JSON and added as a
 * "CreateCampaignTargetEmail" job through the same private helper. The job goes into the given
 * script rather than running directly, so it is tied to whatever else the caller puts into that
 * script.
 */
using System;
using System.Collections.Specialized;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using Newtonsoft.Json;
using Nortavex.ObjectModel;
using Database = OblaTec.BW2Browser.Database;
using JobEngine = OblaTec.BW2Browser.JobEngine.JobEngine;

namespace Nortavex.Business.CRM.Projects.Campaigns.CampaignTargetEvents
{
    public class QueueSubscriptionTokenMessageCommand
    {
        public ItemUniqueId RelatedItemUniqueId { get; set; }
        public string Email { get; set; }
    }

    public class CampaignTargetEventService : ICampaignTargetEventService
    {
        private const string CreateCampaignTargetEmailJobCode = "CreateCampaignTargetEmail";

        /// <summary>
        /// Start and end differ only in the CampaignSubscriptionChange value stored on the queued
        /// command.
        /// </summary>
        public void QueueSubscriptionStartedToDBScript(Database.DBScript dbs, CampaignTargetEventSource source)
        {
            AddCommand(dbs, source, CampaignSubscriptionChange.Start);
        }

        public void QueueSubscriptionEndedToDBScript(Database.DBScript dbs, CampaignTargetEventSource source)
        {
            AddCommand(dbs, source, CampaignSubscriptionChange.End);
        }

        /// <summary>
        /// Unlike the start and end calls, this one has no opt-in check, so a token request always
        /// adds a job.
        /// </summary>
        public void QueueSubscriptionTokenRequestedToDBScript(Database.DBScript dbs, ItemUniqueId subscriberUniqueId, string email)
        {
            AddCommand(dbs, new QueueSubscriptionTokenMessageCommand
            {
                Email = email,
                RelatedItemUniqueId = subscriberUniqueId
            });
        }

        private void AddCommand(Database.DBScript dbs, CampaignTargetEventSource source, CampaignSubscriptionChange subscriptionChange)
        {
            // Sources with no opt-in return here, so no job is added to the script for them.
            if (source.SubscriptionType == CampaignSubscriptionType.NoOptIn) return;

            var command = new QueueCampaignTargetMessageCommand
            {
                CampaignId = source.CampaignId,
                UniqueId = source.TargetUniqueId,
                RelatedItemUniqueId = source.SubscriberUniqueId,
                Email = source.Email,
                CampaignName = source.CampaignName,
                CampaignDescription = source.CampaignDescription,
                SubscriptionType = source.SubscriptionType,
                SubscriptionChange = subscriptionChange
            };

            AddCommand(dbs, command);
        }

        /// <summary>
        /// Each job gets a new GUID string as its identifier and a single parameter named after the
        /// command's runtime type, for example "QueueCampaignTargetMessageCommand", with the JSON
        /// as its value. The two command kinds are therefore told apart by the parameter key.
        /// </summary>
        private void AddCommand(Database.DBScript dbs, object command)
        {
            var commandType = command.GetType();
            JobEngine.AddJobToDBScript(dbs, CreateCampaignTargetEmailJobCode, Guid.NewGuid().ToString(),
                new NameValueCollection
                {
                    {
                        commandType.Name, JsonConvert.SerializeObject(command)
                    }
                });
        }
    }

    /// <summary>
    /// Input for start and end events; each field is copied onto a
    /// QueueCampaignTargetMessageCommand, with SubscriberUniqueId becoming RelatedItemUniqueId.
    /// </summary>
    public class CampaignTargetEventSource
    {
        public long CampaignId { get; set; }
        public ItemUniqueId TargetUniqueId { get; set; }
        public ItemUniqueId SubscriberUniqueId { get; set; }
        public string Email { get; set; }
        public CampaignSubscriptionType SubscriptionType { get; set; }
        public string CampaignName { get; set; }
        public string CampaignDescription { get; set; }
    }

    /// <summary>
    /// Payload serialized into the job parameter, so its property names become the JSON keys.
    /// </summary>
    public class QueueCampaignTargetMessageCommand
    {
        public long CampaignId { get; set; }
        public ItemUniqueId UniqueId { get; set; }
        public ItemUniqueId RelatedItemUniqueId { get; set; }
        public string CampaignName { get; set; }
        public string CampaignDescription { get; set; }
        public CampaignSubscriptionType SubscriptionType { get; set; }
        public CampaignSubscriptionChange SubscriptionChange { get; set; }
        public string Email { get; set; }
    }
}
