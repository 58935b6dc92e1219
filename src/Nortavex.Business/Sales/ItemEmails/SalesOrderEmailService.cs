/*
 * Emails sales orders: it claims order items, picks order template names and adds the target
 * delivery date to the sales document replacements. When a server base address is set, it also
 * adds links to the order and to the order list.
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

    public class SalesOrderEmailService : SalesDocumentEmailService
    {
        public SalesOrderEmailService(
            Portal portal,
            IDocumentService documentService,
            IEmailAddressService emailAddressService,
            IBusinessItemTextService businessItemTextService,
            ISalutationService salutationService) : base(portal, documentService, emailAddressService, businessItemTextService, salutationService)
        {
            this.Order = 10;
        }

        public override bool IsApplicable(ItemUniqueId itemUniqueId)
        {
            // Compares the object id alone, while the base service matches by group membership.
            return itemUniqueId.Boid == Constants.Sales.Objects.Order.Id;
        }

        protected override string GetRequestTemplateName(BusinessItemEmailType messageType)
        {
            // WebLink gives OrderWebLink, and every other message type gives OrderAttachment.
            return messageType == BusinessItemEmailType.WebLink ? "OrderWebLink" : "OrderAttachment";
        }

        protected override Replacements GetReplacements(DocumentBase item, ItemUniqueId recipientUniqueId, int languageNumber, CultureInfo cultureInfo)
        {
            Replacements replacements = base.GetReplacements(item, recipientUniqueId, languageNumber, cultureInfo);
            // Uses the same key name as SalesDeliveryNoteEmailService, filled from the document's
            // target delivery date property.
            replacements.AddDateDayOfMonthYear("SalesDocument_TargetDeliveryDate", item.Properties[Constants.Sales.Dimensions.SalesDocumentTargetDeliveryDate].ValueAsDateTime);

            if (!string.IsNullOrEmpty(Constants.VNextIntegration.Registry.ServerBaseAddress.Value))
            {
                // For order 42, Url joins the server address with sales-orders/42, and OrdersUrl
                // joins it with sales-orders.
                replacements.AddRaw("Url", UrlHelper.Combine(Constants.VNextIntegration.Registry.ServerBaseAddress.Value, string.Format("sales-orders/{0}", item.UniqueId.Id)));
                replacements.AddRaw("OrdersUrl", UrlHelper.Combine(Constants.VNextIntegration.Registry.ServerBaseAddress.Value, "sales-orders"));
            }

            return replacements;
        }
    }
}
