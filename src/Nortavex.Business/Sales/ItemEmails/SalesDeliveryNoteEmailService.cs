/*
 * Emails delivery notes: it claims delivery note items, picks delivery note template names and
 * adds the target delivery date to the sales document replacements. When a server base address is
 * set, it also adds links to the note and to the delivery note list.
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

    public class SalesDeliveryNoteEmailService : SalesDocumentEmailService
    {
        public SalesDeliveryNoteEmailService(
            Portal portal,
            IDocumentService documentService,
            IEmailAddressService emailAddressService,
            IBusinessItemTextService businessItemTextService,
            ISalutationService salutationService) : base(portal, documentService, emailAddressService, businessItemTextService, salutationService)
        {
            // 10 here, against 20 in the SalesDocumentEmailService base.
            this.Order = 10;
        }

        public override bool IsApplicable(ItemUniqueId itemUniqueId)
        {
            // Compares the object id alone, not group membership as the base does.
            return itemUniqueId.Boid == Constants.Sales.Objects.DeliveryNote.Id;
        }

        protected override string GetRequestTemplateName(BusinessItemEmailType messageType)
        {
            return messageType == BusinessItemEmailType.WebLink ? "DeliveryNoteWebLink" : "DeliveryNoteAttachment";
        }

        protected override Replacements GetReplacements(DocumentBase item, ItemUniqueId recipientUniqueId, int languageNumber, CultureInfo cultureInfo)
        {
            Replacements replacements = base.GetReplacements(item, recipientUniqueId, languageNumber, cultureInfo);
            // Uses the same key name as SalesOrderEmailService and is added on top of the base
            // keys.
            replacements.AddDateDayOfMonthYear("SalesDocument_TargetDeliveryDate", item.Properties[Constants.Sales.Dimensions.SalesDocumentTargetDeliveryDate].ValueAsDateTime);

            if (!string.IsNullOrEmpty(Constants.VNextIntegration.Registry.ServerBaseAddress.Value))
            {
                // For delivery note 42, Url joins the server address with delivery-notes/42, and
                // DeliveryNotesUrl joins it with delivery-notes.
                replacements.AddRaw("Url", UrlHelper.Combine(Constants.VNextIntegration.Registry.ServerBaseAddress.Value, string.Format("delivery-notes/{0}", item.UniqueId.Id)));
                replacements.AddRaw("DeliveryNotesUrl", UrlHelper.Combine(Constants.VNextIntegration.Registry.ServerBaseAddress.Value, "delivery-notes"));
            }

            return replacements;
        }
    }
}
