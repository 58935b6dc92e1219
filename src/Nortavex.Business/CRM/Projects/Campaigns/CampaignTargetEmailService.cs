/*
 * Builds and sends an email activity for a campaign target, either a campaign message or a
 * subscription token message. Each GenerateMessage overload first calls CreateEmail, which sets
 * the configured sending team and links the related account or contact. It then picks a language
 * from the related item or the portal, asks the message content service for the subject and body,
 * and calls SendEmail. The portal and content service are set once in the constructor and shared
 * by every call.
 */
using System;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.Business.CRM.Activity;
using Nortavex.Business.CRM.Projects.Campaigns.CampaignTargetEvents;
using Nortavex.Business.CRM.Projects.Campaigns.CampaignTargetMessages;
using Nortavex.Business.Common;
using static Nortavex.Business.Constants;
using static Nortavex.Business.Constants.Projects;
using static Nortavex.Business.Constants.VNextIntegration;
using Nortavex.ObjectModel;
using Nortavex.Utils;

namespace Nortavex.Business.CRM.Projects.Campaigns
{
    public class CampaignTargetEmailService
    {
        private readonly Portal portal;
        private readonly ICampaignTargetMessageContentService messageContentService;

        public CampaignTargetEmailService(Portal portal)
        {
            this.portal = portal;
            messageContentService = ContainerFactory.GetItem<ICampaignTargetMessageContentService>();
        }

        public void GenerateMessage(QueueCampaignTargetMessageCommand command)
        {
            // The email is created first, so a missing team configuration stops the call before
            // any language lookup or content generation.
            var email = CreateEmail(command.RelatedItemUniqueId);

            // Only campaign messages link the activity to the campaign; the token message overload
            // leaves Activity_Project_ID unset.
            email.Properties["Activity_Project_ID"].Value = command.CampaignId;

            var languageNumber = GetLanguageNumber(command.RelatedItemUniqueId);

            email.Properties["Activity_To"].Value = command.Email;

            // ResolveUniqueId runs while the source object is built. An empty target id therefore
            // throws before content is generated, and a target given only by GUID gets its numeric
            // id filled in.
            var content = messageContentService.GetMessageContent(new CampaignTargetMessageSource
            {
                LanguageNumber = languageNumber,
                CampaignId = command.CampaignId,
                CampaignName = command.CampaignName,
                CampaignDescription = command.CampaignDescription,
                SubscriptionType = command.SubscriptionType,
                TargetUniqueId = ResolveUniqueId(command.UniqueId),
                RelatedItemUniqueId = command.RelatedItemUniqueId,
                SubscriptionChange = command.SubscriptionChange
            });

            email.Properties["Activity_Subject"].Value = content.Subject;
            email.Properties["Activity_Remarks"].Value = content.Body;

            // SendEmail runs only after sender, recipient, links, subject and body are all set.
            email.SendEmail();
        }

        public void GenerateMessage(QueueSubscriptionTokenMessageCommand command)
        {
            var email = CreateEmail(command.RelatedItemUniqueId);

            var languageNumber = GetLanguageNumber(command.RelatedItemUniqueId);

            email.Properties["Activity_To"].Value = command.Email;

            var content = messageContentService.GetMessageContent(new SubscriptionTokenMessageSource
            {
                LanguageNumber = languageNumber,
                RelatedItemUniqueId = command.RelatedItemUniqueId
            });

            email.Properties["Activity_Subject"].Value = content.Subject;
            email.Properties["Activity_Remarks"].Value = content.Body;

            email.SendEmail();
        }

        Activity.Email CreateEmail(ItemUniqueId relatedItemUniqueId)
        {
            // A team value of zero means no team is configured, and the email cannot be given a
            // sender team or From address.
            var teamId = Constants.VNextIntegration.Registry.EmailCommunicationTeam.ValueId;

            if (teamId == 0)
            {
                throw new InvalidOperationException("Team for sending portal emails is not configured in the registry");
            }

            var email = (Activity.Email)portal.CreateItem(Constants.Activities.Objects.Email.Guid, false);

            email.Properties["Activity_AssignedTo_Team_ID"].Value = teamId;
            // The From address is looked up from the team item, so the sender follows whichever
            // team the registry names.
            email.Properties["Activity_From"].Value = ContainerFactory.GetItem<IEmailAddressService>().GetItemEmailAddress(teamId);

            // The related item is linked as an account when its business object id is in the
            // accounts group, otherwise as a contact when it is in the contacts group. An item in
            // neither group is left unlinked.
            if (Constants.Accounts.Groups.Accounts.IsMember(relatedItemUniqueId.Boid))
            {
                email.Properties["Activity_Account_ID"].Value = relatedItemUniqueId.Id;
            }
            else if (Constants.Accounts.Groups.Contacts.IsMember(relatedItemUniqueId.Boid))
            {
                email.Properties["Activity_AccountContact_ID"].Value = relatedItemUniqueId.Id;
            }

            return email;
        }

        int GetLanguageNumber(ItemUniqueId recipientUniqueId)
        {
            // The related item's own language comes first. An empty id falls back to the portal
            // language.
            if (!recipientUniqueId.IsEmpty)
            {
                return ContainerFactory.GetItem<ILanguageService>().GetItemLanguageNumber(recipientUniqueId);
            }
            else
            {
                return portal.TryGetPortalLanguageNumber();
            }
        }

        ItemUniqueId ResolveUniqueId(ItemUniqueId uniqueId)
        {
            if (uniqueId.IsEmpty)
                throw new ArgumentException("Campaign target should have unique id");

            // A target that carries only a GUID (Id 0) is looked up by that GUID to get its
            // numeric id, and the Boid and GUID are kept. For example, Id 0 with GUID g becomes
            // (id found for g, Boid, g).
            if (uniqueId.Id == 0)
                return new ItemUniqueId(portal.GetItemIDbyGUID(uniqueId.Guid), uniqueId.Boid, uniqueId.Guid);

            return uniqueId;
        }
    }
}
