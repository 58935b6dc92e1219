/*
 * Supplies the notification subject for account items, the account's last name. It watches no
 * properties, so status-update notifications for accounts carry no change lines.
 */
namespace Nortavex.Business.Service.ItemFollowing.Builders
{
    using OblaTec.BW2Browser;
    using OblaTec.BW2Browser.Tools;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using Nortavex.ObjectModel;

    internal class AccountNotificationBuilder : ItemFollowing.Builders.NotificationBuilderBase
    {
        public AccountNotificationBuilder(Portal portal)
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
                    string.Format(@"SELECT Account_LastName
FROM terpAccounts 
WHERE Account_ID = {0}", itemId.Id)
                    );
            // An ID with no matching account row raises ArgumentException rather than producing an
            // empty subject.
            if (itemOverview.RowCount == 0)
            {
                throw new ArgumentException("itemId");
            }
            return itemOverview.GetValueAsString(0, "Account_LastName");
        }
    }
}
