/*
 * Expense reports are read from the purchase documents table. The subject joins the number and
 * subject text, and the purchase document status is the watched field.
 */
namespace Nortavex.Business.Service.ItemFollowing.Builders
{
    using OblaTec.BW2Browser;
    using OblaTec.BW2Browser.Tools;
    using System;
    using System.Collections.Generic;
    using Nortavex.ObjectModel;

    internal class ExpenseReportNotificationBuilder : NotificationBuilderBase
    {
        public ExpenseReportNotificationBuilder(Portal portal)
            : base(portal)
        {
        }

        public override IEnumerable<string> GetNotifyOnChangePropertyNames()
        {
            yield return "PurchaseDocument_Status_Dimension_ID";
        }

        public override string GetSubject(ItemUniqueId itemId)
        {
            Table itemOverview =
                portal.GetTableNoCacheUpdate(
                    string.Format(@"SELECT PurchaseDocument_Number, PurchaseDocument_Subject
FROM terpPurchaseDocuments 
WHERE PurchaseDocument_ID = {0}", itemId.Id)
                    );
            if (itemOverview.RowCount == 0)
            {
                // Raised when the ID matches no purchase document.
                throw new ArgumentException("itemId");
            }
            // Example: number 8 and subject X give "8 - X".
            return itemOverview.GetValueAsString(0, "PurchaseDocument_Number") + " - " + itemOverview.GetValueAsString(0, "PurchaseDocument_Subject");
        }
    }
}
