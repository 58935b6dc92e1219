/*
 * Specializes the purchase document email service for requests for quotation. It matches only that
 * business object, sets Order to 10 and selects the request-for-quotation attachment template.
 * Replacements, recipient, sender, subject and attachments are inherited unchanged.
 */
using System;
using OblaTec.BW2Browser;
using OblaTec.BusinessSuite.Purchase.Documents;
using Nortavex.Business.CRM.Documents;
using Nortavex.Business.Common;
using Nortavex.Business.Common.HtmlTemplates;
using Nortavex.Business.Common.ItemEmails;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Purchase.ItemEmails
{
    public class PurchaseRequestForQuotationEmailService : PurchaseDocumentEmailService
    {
        public PurchaseRequestForQuotationEmailService(Portal portal, IDocumentService documentService,
            IEmailAddressService emailAddressService, IBusinessItemTextService businessItemTextService,
            ISalutationService salutationService) : base(portal, documentService, emailAddressService,
            businessItemTextService, salutationService)
        {
            Order = 10;
        }


        public override bool IsApplicable(ItemUniqueId itemUniqueId)
        {
            // Exact object id match, narrower than the base class's group test.
            return itemUniqueId.Boid == Constants.Purchase.Objects.RequestForQuotation.Id;
        }

        protected override string GetRequestTemplateName(BusinessItemEmailType messageType)
        {
            /// We could always deliver via email attachment
            if (messageType == BusinessItemEmailType.WebLink)
            {
                throw new NotImplementedException("Purchase documents do not support web links");
            }

            // Only attachment delivery reaches this line; the returned name selects the embedded
            // template.
            return "RequestForQuotationAttachment";
        }
    }
}
