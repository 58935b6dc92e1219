/*
 * Sets up e-mails for the Reminder object, the dunning notice, on top of the general sales e-mail
 * service. The Order 10 set in its constructor is what sets it apart from the general service,
 * which uses 20 and also matches the dunning notice group. The base service drives the flow and
 * calls these overrides as hooks: the attachment creator that can add the payment slip, the
 * template names, and the link replacements.
 */
namespace Nortavex.Business.Sales.ItemEmails
{
    using Nortavex.Business.CRM.Documents;
    using Nortavex.Business.Common;
    using Nortavex.Business.Common.HtmlTemplates;
    using Nortavex.Business.Common.ItemEmails;
    using Nortavex.Business.SalesPurchase;
    using OblaTec.BusinessSuite.Sales.Documents;
    using OblaTec.BW2Browser;
    using Nortavex.ObjectModel;
    using Nortavex.Utils;
    using System.Globalization;
    using Nortavex.Business;

    /// <summary>
    /// Dunning notice e-mails, with the payment slip attachment and links to the invoice area.
    /// </summary>
    public class SalesDunningNoticeEmailService : SalesDocumentEmailService
    {
        public SalesDunningNoticeEmailService(
            Portal portal,
            IDocumentService documentService,
            IEmailAddressService emailAddressService,
            IBusinessItemTextService businessItemTextService,
            ISalutationService salutationService) : base(portal, documentService, emailAddressService, businessItemTextService, salutationService)
        {
            // Lower Order than the general sales service, which also matches dunning notices.
            this.Order = 10;
        }

        public override bool IsApplicable(ItemUniqueId itemUniqueId)
        {
            // Matches only the Reminder object id. Other members of the dunning notice group are
            // still matched by the general service, whose IsApplicable covers that group.
            return itemUniqueId.Boid == Constants.Sales.Objects.Reminder.Id;
        }

        protected override SalesDocumentEmailAttachmentCreator CreateAttachmentCreator()
        {
            // Uses the creator that can attach the payment slip as a second PDF.
            return new PaymentPartSalesDocumentEmailAttachmentCreator(this.portal, this.documentService, businessItemTextService);
        }

        protected override string GetRequestTemplateName(BusinessItemEmailType messageType)
        {
            // Any type other than WebLink gets the attachment template. Both names are looked up
            // as embedded templates under the base service's namespace.
            return messageType == BusinessItemEmailType.WebLink ? "DunningNoticeWebLink" : "DunningNoticeAttachment";
        }

        protected override Replacements GetReplacements(DocumentBase item, ItemUniqueId recipientUniqueId, int languageNumber, CultureInfo cultureInfo)
        {
            // The base fills the common sales fields, the cached properties and a plain "Url", so
            // the link added below overwrites that "Url".
            Replacements replacements = base.GetReplacements(item, recipientUniqueId, languageNumber, cultureInfo);

            if (!string.IsNullOrEmpty(Constants.VNextIntegration.Registry.ServerBaseAddress.Value))
            {
                // The notice link sits under invoices, e.g. "invoices/42/dunning-notice" for id
                // 42.
                replacements.AddRaw("Url", UrlHelper.Combine(Constants.VNextIntegration.Registry.ServerBaseAddress.Value, string.Format("invoices/{0}/dunning-notice", item.UniqueId.Id)));
                // Without a server address neither link is added, and the templates get no "Url"
                // at all.
                replacements.AddRaw("DebtorDocumentsUrl", UrlHelper.Combine(Constants.VNextIntegration.Registry.ServerBaseAddress.Value, "invoices"));
            }

            return replacements;
        }
    }
}
