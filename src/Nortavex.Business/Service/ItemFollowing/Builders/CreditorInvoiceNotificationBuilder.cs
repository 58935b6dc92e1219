/*
 * Supplies the subject and watched status field for creditor invoices. Both are read from purchase
 * documents joined to their account.
 */
namespace Nortavex.Business.Service.ItemFollowing.Builders
{
    using OblaTec.BW2Browser;
    using OblaTec.BW2Browser.Tools;
    using System;
    using System.Collections.Generic;
    using Nortavex.ObjectModel;

    internal class CreditorInvoiceNotificationBuilder : NotificationBuilderBase
    {
        public CreditorInvoiceNotificationBuilder(Portal portal)
            : base(portal)
        {
        }

        public override IEnumerable<string> GetNotifyOnChangePropertyNames()
        {
            yield return "PurchaseDocument_Status_Dimension_ID";
        }

        public override string GetSubject(ItemUniqueId itemId)
        {
            // The inner join drops invoices whose account row is missing, so such invoices raise
            // ArgumentException just like an unknown ID.
            Table itemOverview =
                portal.GetTableNoCacheUpdate(
                    string.Format(@"SELECT Account_LastName, PurchaseDocument_Number 
FROM terpPurchaseDocuments 
INNER JOIN terpAccounts ON PurchaseDocument_Account_ID = Account_ID
WHERE PurchaseDocument_ID = {0}", itemId.Id)
                    );
            if (itemOverview.RowCount == 0)
            {
                throw new ArgumentException("itemId");
            }
            // The number comes first, then the account's last name. Example: number 57 with
            // account name X gives "57 - X".
            return itemOverview.GetValueAsString(0, "PurchaseDocument_Number") + " - " + itemOverview.GetValueAsString(0, "Account_LastName");
        }
    }
}
