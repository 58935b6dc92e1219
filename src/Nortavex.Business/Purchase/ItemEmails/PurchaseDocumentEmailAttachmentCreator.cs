/*
 * Names and locates the PDF report attached to purchase document emails. The report is the
 * document's default report. The file name comes from a registry template when one is set.
 * Otherwise it is built from the document's short text plus the account's medium text, cut to 80
 * characters, made valid as a file name and given the PDF extension.
 */
using System;
using OblaTec.BW2Browser;
using OblaTec.BusinessSuite.Purchase.Documents;
using Nortavex.Business.CRM.Documents;
using Nortavex.Business.Common.ItemEmails;
using Nortavex.Utils;

namespace Nortavex.Business.Purchase.ItemEmails
{
    public class PurchaseDocumentEmailAttachmentCreator : DocumentEmailAttachmentCreator<DocumentBase>
    {
        public PurchaseDocumentEmailAttachmentCreator(Portal portal, IDocumentService documentService,
            IBusinessItemTextService businessItemTextService) : base(portal, documentService, businessItemTextService)
        {
        }

        protected override string FileNameTemplateString =>
            Constants.Purchase.Registry.PurchaseDocumentAttachmentNameTemplateString.Value;

        protected override long GetReportId(DocumentBase item)
        {
            return item.GetDefaultReportID();
        }

        protected override string GetAttachmentFileName(DocumentBase item)
        {
            if (string.IsNullOrEmpty(FileNameTemplateString))
            {
                var itemText = businessItemTextService.GetText(item.UniqueId.Id, ItemCacheFormat.Short);

                // An account id of 0 means there is no account, so only the document text is used.
                if (item.AccountId != 0)
                {
                    var accountText = portal.Cache.GetItemTextMedium(item.AccountId).Trim();
                    if (!string.IsNullOrEmpty(accountText))
                    {
                        itemText += " " + accountText;
                    }
                }

                // Truncation happens before the extension is appended, so the final name can be
                // longer than 80 characters by the extension's length.
                itemText = itemText.TruncateTo(80, false).ValidateFileName();
                if (!itemText.EndsWith(PdfFileType, StringComparison.InvariantCultureIgnoreCase))
                {
                    itemText += PdfFileType;
                }

                return itemText;
            }

            return base.GetAttachmentFileName(item);
        }
    }
}
