/*
 * Resolves text blocks for sales and purchase document emails. The bookmark itemreporttextblock,
 * matched case-insensitively, maps to the text block of the document's default report; other
 * bookmarks use the base lookup. After the base placeholder pass, any remaining placeholders are
 * filled from the properties of the document's account, and of its contact and project when these
 * are set. Unknown placeholders are left in the text.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.Common.HtmlTemplates;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BusinessSuite.SalesPurchaseBase.Documents;
using Nortavex.Business.Common.ItemEmails;
using Nortavex.ObjectModel;

namespace Nortavex.Business.SalesPurchase.ItemEmails
{
    public class DocumentEmailTextBlockService : EmailTextBlockService<DocumentBase>
    {
        private const string ReportTextBlockBookmarkName = "itemreporttextblock";

        public DocumentEmailTextBlockService(Portal portal) : base(portal)
        {
        }

        protected override long GetTextBlockId(string bookmark, DocumentBase item)
        {
            if (string.Equals(ReportTextBlockBookmarkName, bookmark, StringComparison.InvariantCultureIgnoreCase))
            {
                var reportId = item.GetDefaultReportID();
                if (reportId == 0)
                {
                    // With no default report there is no text block, so 0 is returned without a
                    // cache lookup.
                    return 0;
                }

                return portal.Cache.GetItemID(reportId, "[{Report_TextBlock_ID}]");
            }

            return base.GetTextBlockId(bookmark, item);
        }

        protected override string ReplaceTextBlockPlaceholders(DocumentBase item, string text)
        {
            text = base.ReplaceTextBlockPlaceholders(item, text);
            IPlaceholderService placeholderService = new PlaceholderService();

            // Returning here avoids opening any items when the text has nothing left to replace.
            if (!placeholderService.ContainsPlaceholders(text))
            {
                return text;
            }

            var replacements = new Dictionary<string, object>();

            // The account is always included; the contact and the project are added only when
            // their ids are non-zero.
            var itemUniqueIds = new List<ItemUniqueId>
            {
                new ItemUniqueId(item.AccountId, portal.GetItemBOID(item.AccountId))
            };
            if (item.AccountContactId != 0)
            {
                itemUniqueIds.Add(new ItemUniqueId(item.AccountContactId,
                    portal.GetItemBOID(item.AccountContactId)));
            }

            if (item.ProjectId != 0)
            {
                itemUniqueIds.Add(new ItemUniqueId(item.ProjectId,
                    portal.GetItemBOID(item.ProjectId)));
            }

            // The items are opened read-only in one call and closed in the finally block, so they
            // are released even if copying properties throws.
            var items = portal.OpenItems(itemUniqueIds.Select(x => x.Id).ToArray(),
                itemUniqueIds.Select(x => x.Boid).ToArray(), BusinessItem.OpenStyle.OpenReadOnly);

            try
            {
                foreach (var businessItem in items)
                {
                    AddPropertiesToReplacements(businessItem, replacements);
                }
            }
            finally
            {
                portal.CloseItems(items);
            }

            // Values are formatted with the current thread's UI culture.
            placeholderService.Init(replacements, Thread.CurrentThread.CurrentUICulture,
                PlaceholderReplacementKeyNotFoundOption.KeepPlaceholder);

            return placeholderService.ReplaceAsString(text);
        }
    }
}
