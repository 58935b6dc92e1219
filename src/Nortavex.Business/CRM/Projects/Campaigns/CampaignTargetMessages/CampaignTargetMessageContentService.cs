/*
 * Builds the subject and HTML body of campaign subscription emails for a given language. Campaign
 * messages take their template name from the subscription type and change through TemplateNames,
 * while token messages always use "SubscriptionSettings". Each body is filled with replacements: a
 * subscription settings URL, the administration email address and, for campaign messages, the
 * campaign name and description. Double opt-in messages also get a confirmation URL built from a
 * configured external input action. Subjects come from translated field captions.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using Nortavex.Business;
using Nortavex.Business.Common;
using Nortavex.Business.Common.HtmlTemplates;
using static Nortavex.Business.Constants.Common.Objects;
using static Nortavex.Business.Constants.Common.Registry;
using Nortavex.BW2Client.Extensions;
using Nortavex.ObjectModel;

namespace Nortavex.Business.CRM.Projects.Campaigns.CampaignTargetMessages
{
  public class CampaignTargetMessageContentService : ICampaignTargetMessageContentService
    {
     /// <summary>
     /// Only SingleOptIn and DoubleOptIn pairs are listed, so any other type, such as NoOptIn,
     /// makes GetRequestTemplateName throw.
     /// </summary>
     private static readonly Dictionary<(CampaignSubscriptionType, CampaignSubscriptionChange), string> TemplateNames = new Dictionary<(CampaignSubscriptionType, CampaignSubscriptionChange), string> {
         { (CampaignSubscriptionType.SingleOptIn, CampaignSubscriptionChange.Start), "SingleOptIn" },
         { (CampaignSubscriptionType.SingleOptIn, CampaignSubscriptionChange.End), "SingleOptOut" },
         { (CampaignSubscriptionType.DoubleOptIn, CampaignSubscriptionChange.Start), "DoubleOptIn" },
         { (CampaignSubscriptionType.DoubleOptIn, CampaignSubscriptionChange.End), "DoubleOptOut" }};

        private readonly Portal portal;
        private readonly HtmlTemplateService htmlTemplateService;

        public CampaignTargetMessageContentService(Portal portal)
        {
            this.portal = portal;
            this.htmlTemplateService = new HtmlTemplateService(portal, "CustomCampaignTargetMessages", typeof(CampaignTargetMessageContentService).Namespace + ".Templates");
        }

        public EmailMessageContent GetMessageContent(CampaignTargetMessageSource source)
        {
            // The culture is passed only to Replacements; the template and caption lookups use the
            // raw language number.
            var cultureInfo = portal.GetLanguageCulture(source.LanguageNumber);
            var replacements = GetReplacements(source, cultureInfo);
            var template = htmlTemplateService.GetTemplate(GetRequestTemplateName(source.SubscriptionType, source.SubscriptionChange), source.LanguageNumber, replacements);
            // An End change picks the cancellation caption and Start picks the subscription
            // caption; ToString("00") pads the language, so 5 becomes "05".
            var subject = portal.Translation.GetFieldCaption(source.SubscriptionChange == CampaignSubscriptionChange.End ? "CampaignTarget.SubscriptionCancellation" : "CampaignTarget.Subscription", source.LanguageNumber.ToString("00"));
            return new EmailMessageContent(subject, template);
        }

        public EmailMessageContent GetMessageContent(SubscriptionTokenMessageSource source)
        {
            var cultureInfo = portal.GetLanguageCulture(source.LanguageNumber);
            var replacements = GetReplacements(source, cultureInfo);
            var template = htmlTemplateService.GetTemplate("SubscriptionSettings", source.LanguageNumber, replacements);
            var subject = portal.Translation.GetFieldCaption("SubscriptionToken.Subject", source.LanguageNumber.ToString("00"));
            return new EmailMessageContent(subject, template);
        }
        
        private Replacements GetReplacements(CampaignTargetMessageSource source, System.Globalization.CultureInfo cultureInfo)
        {
            var replacements = new Replacements(cultureInfo);
            replacements.Add("CampaignDescription", source.CampaignDescription);
            replacements.Add("CampaignName", source.CampaignName);
            // The settings URL goes in through AddRaw, unlike the text values added with Add.
            replacements.AddRaw("UrlSubscriptionSettings", new CampaignSubscriberTokenService(portal).CreateUrl(source.RelatedItemUniqueId));
            replacements.Add("EmailSubscriptionAdministration", GetSubscriptionAdministrationEmail());

            // Only double opt-in gets a "Url" entry; single opt-in bodies receive no confirmation
            // link.
            if (source.SubscriptionType == CampaignSubscriptionType.DoubleOptIn)
            {
                replacements.Add("Url", GetConfirmationUrl(source));
            }

            return replacements;
        }

        private Replacements GetReplacements(SubscriptionTokenMessageSource source, System.Globalization.CultureInfo cultureInfo)
        {
            var replacements = new Replacements(cultureInfo);
            replacements.AddRaw("UrlSubscriptionSettings",
                new CampaignSubscriberTokenService(portal).CreateUrl(source.RelatedItemUniqueId));
            replacements.Add("EmailSubscriptionAdministration", this.GetSubscriptionAdministrationEmail());

            return replacements;
        }

        /// <summary>
        /// Start and End map to different action codes. Exactly one action type must have a short
        /// text equal to the code, ignoring case, and exactly one action must use that type.
        /// </summary>
        private string GetConfirmationUrl(CampaignTargetMessageSource source)
        {
            var actionCode = source.SubscriptionChange == CampaignSubscriptionChange.Start
                ? "ConfirmSubscriptionStart"
                : "ConfirmSubscriptionEnd";

            // SingleOrDefault throws if two types share the code and yields 0 if none does, which
            // the next line reports.
            var actionTypeId = portal.Cache.GetCachedIDs(ExternalInputActionType.Id)
                .SingleOrDefault(x => string.Equals(portal.Cache.GetItemTextShort(x), actionCode, StringComparison.InvariantCultureIgnoreCase));
            if (actionTypeId == 0) throw new InvalidOperationException("Action definition  with code " + actionCode + " not found");

            // Actions are matched by their type dimension id; zero or several matches both fail.
            var actions = portal.Cache.GetCachedIDs(ExternalInputAction.Id)
                .Where(x => portal.Cache.GetItemID(x, "[{ExternalInputAction_Type_Dimension_ID}]") == actionTypeId)
                .ToList();
            if (actions.Count != 1) throw new InvalidOperationException(
                $"Found {actions.Count} action with code {actionCode}. One action is required.");
            var actionId = actions.Single();

            // The opened action is closed in the finally block, even when the URL cannot be built.
            var action = portal.OpenTypedItem<OblaTec.BusinessSuite.ExternalInputAction>(actionId, ExternalInputAction.Id, BusinessItem.OpenStyle.Normal);

            try
            {
                var template = action.GetTemplateUrl();
                // The campaign id and the numeric target id are the parameter values passed to the
                // action.
                var variables = action.GetInstanceUrlParameters(null, new Dictionary<string, string>
                {
                    { "CampaignId", source.CampaignId.ToString() },
                    { "TargetId", source.TargetUniqueId.Id.ToString() }
                });
                var templateField = OblaTec.BusinessSuite.ExternalInputAction.ConvertToTemplateString(actionId);
                // This drops the first two and last two characters; a 10-character string keeps
                // its middle six. The result is the environment key for the parameters.
                templateField = templateField.Substring(2, templateField.Length - 4);
                var portalExternalUrl = PortalExternalUrl.Value;

                if (string.IsNullOrEmpty(portalExternalUrl))
                {
                    throw new InvalidOperationException("External input action requires a valid portal external url. The value should be defined in the registry");
                }
                // A trailing slash is added when missing, so "portal" becomes "portal/".
                if (!portalExternalUrl.EndsWith("/"))
                {
                    portalExternalUrl += "/";
                }

                // Keys are compared ignoring case.
                var environment = new Dictionary<string, string>(StringComparer.InvariantCultureIgnoreCase)
                {
                    {templateField, variables },
                    {"PortalExternalUrl", portalExternalUrl }
                };
                return portal.ReplaceSQL(template, false, environment);
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(action);
            }
        }

        /// <summary>
        /// The address belongs to the item whose id is held in the EmailCommunicationTeam registry
        /// value.
        /// </summary>
        private string GetSubscriptionAdministrationEmail()
        {
            return ContainerFactory.GetItem<IEmailAddressService>().GetItemEmailAddress(Nortavex.Business.Constants.VNextIntegration.Registry.EmailCommunicationTeam.ValueId);
        }

        private static string GetRequestTemplateName(CampaignSubscriptionType subscriptionType, CampaignSubscriptionChange subscriptionChange)
        {
            if (TemplateNames.TryGetValue((subscriptionType, subscriptionChange),
                out var template)) return template;
            throw new ArgumentOutOfRangeException(
                $"Template not found for subscription type {subscriptionType} and change {subscriptionChange}");
        }
    }

    /// <summary>
    /// LanguageNumber selects the culture, the template language and the subject caption.
    /// </summary>
    public class CampaignTargetMessageSource
    {
        public int LanguageNumber { get; set; }
        public long CampaignId { get; set; }
        public ItemUniqueId TargetUniqueId { get; set; }
        public ItemUniqueId RelatedItemUniqueId { get; set; }
        public string CampaignName { get; set; }
        public string CampaignDescription { get; set; }
        public CampaignSubscriptionType SubscriptionType { get; set; }
        public CampaignSubscriptionChange SubscriptionChange { get; set; }       
    }
}
