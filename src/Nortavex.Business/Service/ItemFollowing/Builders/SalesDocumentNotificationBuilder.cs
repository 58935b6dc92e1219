/*
 * Supplies the subject and watched field for sales documents. The subject joins the number and
 * subject text, and only the edit status dimension is reported.
 */
namespace Nortavex.Business.Service.ItemFollowing.Builders
{
    using OblaTec.BW2Browser;
    using OblaTec.BW2Browser.Tools;
    using System;
    using System.Collections.Generic;
    using Nortavex.ObjectModel;

    internal class SalesDocumentNotificationBuilder : NotificationBuilderBase
    {
        public SalesDocumentNotificationBuilder(Portal portal)
            : base(portal)
        {
        }

        public override IEnumerable<string> GetNotifyOnChangePropertyNames()
        {
            yield return "SalesDocument_Edit_Status_Dimension_ID";
        }

        public override string GetSubject(ItemUniqueId itemId)
        {
            Table itemOverview =
                portal.GetTableNoCacheUpdate(
                    string.Format(@"SELECT SalesDocument_Subject, SalesDocument_Number 
FROM terpSalesDocuments 
WHERE SalesDocument_ID = {0}", itemId.Id)
                    );
            if (itemOverview.RowCount == 0)
            {
                // Raised when the ID matches no sales document row.
                throw new ArgumentException("itemId");
            }
            // Example: number 9 and subject X give "9 - X".
            return itemOverview.GetValueAsString(0, "SalesDocument_Number") + " - " + itemOverview.GetValueAsString(0, "SalesDocument_Subject");
        }
    }
}
