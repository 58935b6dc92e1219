/*
 * Specializes the purchase document email service for purchase orders. It applies only to the
 * order business object and uses the order attachment template. It adds the target delivery date
 * to the inherited replacements. Its Order of 10 is lower than the 20 set by the base service.
 */
using System;
using System.Globalization;
using OblaTec.BW2Browser;
using OblaTec.BusinessSuite.Purchase.Documents;
using Nortavex.Business.CRM.Documents;
using Nortavex.Business.Common;
using Nortavex.Business.Common.HtmlTemplates;
using Nortavex.Business.Common.ItemEmails;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Purchase.ItemEmails
{
    public class PurchaseOrderEmailService : PurchaseDocumentEmailService
    {
        public PurchaseOrderEmailService(Portal portal, IDocumentService documentService,
            IEmailAddressService emailAddressService, IBusinessItemTextService businessItemTextService,
            ISalutationService salutationService) : base(portal, documentService, emailAddressService,
            businessItemTextService, salutationService)
        {
            Order = 10;
        }


        public override bool IsApplicable(ItemUniqueId itemUniqueId)
        {
            // Matches the exact order object id, a narrower test than the base class's group
            // membership check.
            return itemUniqueId.Boid == Constants.Purchase.Objects.Order.Id;
        }

        protected override string GetRequestTemplateName(BusinessItemEmailType messageType)
        {
            /// We could always deliver via email attachment
            if (messageType == BusinessItemEmailType.WebLink)
            {
                // The whole method is overridden, so this override repeats the web link rejection
                // itself.
                throw new NotImplementedException("Purchase documents do not support web links");
            }

            return "PurchaseOrderAttachment";
        }

        protected override Replacements GetReplacements(DocumentBase item, ItemUniqueId recipientUniqueId,
            int languageNumber, CultureInfo cultureInfo)
        {
            var replacements = base.GetReplacements(item, recipientUniqueId, languageNumber, cultureInfo);

            // The target delivery date is read as a DateTime and added after all of the base
            // replacements.
            replacements.AddDateDayOfMonthYear("PurchaseDocument_TargetDeliveryDate",
                item.Properties["PurchaseDocument_TargetDeliveryDate"].ValueAsDateTime);

            return replacements;
        }
    }
}
