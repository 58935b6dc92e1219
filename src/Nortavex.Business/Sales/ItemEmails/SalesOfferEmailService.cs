/*
 * Sends quote emails with the same structure as the invoice service. It applies only to quote
 * items, picks the web-link or attachment offer template, and adds a link to the quote plus a link
 * to the quote list when a server base address is set. Attachments are left to the base service.
 */
using OblaTec.BusinessSuite.Sales.Documents;
using Nortavex.Business.CRM.Documents;
using Nortavex.Business.Common;
using Nortavex.Business.Common.HtmlTemplates;
using Nortavex.Business.Common.ItemEmails;
using Nortavex.ObjectModel;
using OblaTec.BW2Browser;
using System.Globalization;
using Nortavex.Business.CRM.Activity;
using static Nortavex.Business.Constants;
using Nortavex.Utils;

namespace Nortavex.Business.Sales.ItemEmails
{
    public class SalesOfferEmailService : SalesDocumentEmailService
    {
        public SalesOfferEmailService(Portal portal, IDocumentService documentService, IEmailAddressService emailAddressService, IBusinessItemTextService businessItemTextService, ISalutationService salutationService)
            : base(portal, documentService, emailAddressService, businessItemTextService, salutationService)
        {
            // Same order as the invoice service, so a custom service with a higher order can take
            // precedence.
            Order = 10;
        }

        /// <inheritdoc/>
        public override bool IsApplicable(ItemUniqueId itemUniqueId)
        {
            // Applies only to items whose object ID is the quote object.
            return itemUniqueId.Boid == Constants.Sales.Objects.Quote.Id;
        }

        /// <inheritdoc/>
        protected override string GetRequestTemplateName(BusinessItemEmailType messageType)
        {
            // Any type other than WebLink uses the attachment template.
            switch (messageType)
            {
                case BusinessItemEmailType.WebLink:
                    return "OfferWebLink";
                default:
                    return "OfferAttachment";
            }
        }

        /// <inheritdoc/>
        protected override Nortavex.Business.Common.HtmlTemplates.Replacements GetReplacements(
            DocumentBase item,
            ItemUniqueId recipientUniqueId,
            int languageNumber,
            CultureInfo cultureInfo)
        {
            var replacements = base.GetReplacements(item, recipientUniqueId, languageNumber, cultureInfo);

            string baseUrl = Constants.VNextIntegration.Registry.ServerBaseAddress.Value;
          
            // Without a base address the template gets only the base values; for quote ID 7 the
            // link path is quotes/7, with no suffix as the invoice link has.
            if (!string.IsNullOrEmpty(baseUrl))
            {
                replacements.AddRaw("Url", UrlHelper.Combine(baseUrl, $"quotes/{item.UniqueId.Id}"));
                replacements.AddRaw("QuotesUrl", UrlHelper.Combine(baseUrl, "quotes"));
            }

            return replacements;
        }
    }
}
