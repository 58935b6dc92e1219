/*
 * Supplies the subject for purchase documents as the number and subject text. No fields are
 * watched, so status-update notifications for them carry no change lines.
 */
namespace Nortavex.Business.Service.ItemFollowing.Builders
{
    using OblaTec.BW2Browser;
    using OblaTec.BW2Browser.Tools;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using Nortavex.ObjectModel;

    internal class PurchaseDocumentNotificationBuilder : NotificationBuilderBase
    {
        public PurchaseDocumentNotificationBuilder(Portal portal)
            : base(portal)
        {
        }

        public override IEnumerable<string> GetNotifyOnChangePropertyNames()
        {
            return Enumerable.Empty<string>();
        }

        public override string GetSubject(ItemUniqueId itemId)
        {
            Table itemOverview =
                portal.GetTableNoCacheUpdate(
                    string.Format(@"SELECT PurchaseDocument_Subject, PurchaseDocument_Number 
FROM terpPurchaseDocuments 
WHERE PurchaseDocument_ID = {0}", itemId.Id)
                    );
            if (itemOverview.RowCount == 0)
            {
                // Raised for an ID with no purchase document row.
                throw new ArgumentException("itemId");
            }
            // The number comes first even though the query selects the subject first; values are
            // read by column name, so column order doesn't matter.
            return itemOverview.GetValueAsString(0, "PurchaseDocument_Number") + " - " + itemOverview.GetValueAsString(0, "PurchaseDocument_Subject");
        }
    }
}
