/*
 * Emails credit notes using a different attachment creator than general sales documents, and
 * renders the report even for web link emails. For the web link type it opens its own
 * transactional DBScript, passes the credit note with no email to the creator, executes the script
 * and returns the email untouched. Every other type follows the base path, which saves the email
 * first. It also picks credit note template names and adds invoice links to the replacements when
 * a server base address is set.
 */
namespace Nortavex.Business.Sales.ItemEmails
{
    using Nortavex.Business.CRM.Activity;
    using Nortavex.Business.CRM.Documents;
    using Nortavex.Business.Common;
    using Nortavex.Business.Common.HtmlTemplates;
    using Nortavex.Business.Common.ItemEmails;
    using Nortavex.Business.SalesPurchase;
    using OblaTec.BusinessSuite.Sales.Documents;
    using OblaTec.BW2Browser;
    using OblaTec.BW2Browser.Database;
    using Nortavex.ObjectModel;
    using Nortavex.Utils;
    using System.Globalization;
    using Nortavex.Business;

    public class SalesCreditNoteEmailService : SalesDocumentEmailService
    {
        public SalesCreditNoteEmailService(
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
            return itemUniqueId.Boid == Constants.Sales.Objects.CreditNote.Id;
        }

        protected override SalesDocumentEmailAttachmentCreator CreateAttachmentCreator()
        {
            // CreateAttachmentCreator is virtual in the base, so both this class's web link path
            // and the base AttachReports get this creator.
            return new ZugferdSalesDocumentEmailAttachmentCreator(this.portal, this.documentService, businessItemTextService);
        }

        protected override string GetRequestTemplateName(BusinessItemEmailType messageType)
        {
            return messageType == BusinessItemEmailType.WebLink ? "CreditNoteWebLink" : "CreditNoteAttachment";
        }

        protected override Email AttachReports(DocumentBase item, Email email, BusinessItemEmailType emailType)
        {
            if (emailType == BusinessItemEmailType.WebLink)
            {
                using (DBScript dbs = this.portal.CreateTransactionalDBScript())
                {
                    using (SalesDocumentEmailAttachmentCreator documentEmailAttachmentCreator = CreateAttachmentCreator())
                    {
                        // Null is passed as the email, and unlike the base path the email is not
                        // saved into this script.
                        documentEmailAttachmentCreator.AttachReports(dbs, item, null);
                    }
                    // Execute runs after the creator is disposed, so it carries out all the work
                    // the creator placed on dbs.
                    dbs.Execute();
                }
                return email;
            }

            return base.AttachReports(item, email, emailType);
        }

        protected override Replacements GetReplacements(DocumentBase item, ItemUniqueId recipientUniqueId, int languageNumber, CultureInfo cultureInfo)
        {
            Replacements replacements = base.GetReplacements(item, recipientUniqueId, languageNumber, cultureInfo);

            if (!string.IsNullOrEmpty(Constants.VNextIntegration.Registry.ServerBaseAddress.Value))
            {
                // The credit note link sits under the invoice path: credit note 42 gives the
                // address joined with invoices/42/credit-note.
                replacements.AddRaw("Url", UrlHelper.Combine(Constants.VNextIntegration.Registry.ServerBaseAddress.Value, string.Format("invoices/{0}/credit-note", item.UniqueId.Id)));
                replacements.AddRaw("DebtorDocumentsUrl", UrlHelper.Combine(Constants.VNextIntegration.Registry.ServerBaseAddress.Value, "invoices"));
            }

            return replacements;
        }
    }
}
