/*
 * Supplies the subject and watched status field for creditor payment orders. The subject comes
 * from the payment order's own number and name.
 */
namespace Nortavex.Business.Service.ItemFollowing.Builders
{
    using OblaTec.BW2Browser;
    using OblaTec.BW2Browser.Tools;
    using System;
    using System.Collections.Generic;
    using Nortavex.ObjectModel;

    internal class CreditorPaymentOrderNotificationBuilder : NotificationBuilderBase
    {
        public CreditorPaymentOrderNotificationBuilder(Portal portal)
            : base(portal)
        {
        }

        public override IEnumerable<string> GetNotifyOnChangePropertyNames()
        {
            yield return "PaymentOrder_Status_Dimension_ID";
        }

        public override string GetSubject(ItemUniqueId itemId)
        {
            // Reads one row by ID. If no row is found, ArgumentException is raised below.
            Table itemOverview =
                portal.GetTableNoCacheUpdate(
                    string.Format(@"SELECT PaymentOrder_Name, PaymentOrder_Number 
FROM terpPaymentOrders 
WHERE PaymentOrder_ID = {0}", itemId.Id)
                    );
            if (itemOverview.RowCount == 0)
            {
                throw new ArgumentException("itemId");
            }
            // Example: number 12 and name X give "12 - X", with the number first regardless of the
            // column order in the query.
            return itemOverview.GetValueAsString(0, "PaymentOrder_Number") + " - " + itemOverview.GetValueAsString(0, "PaymentOrder_Name");
        }
    }
}
