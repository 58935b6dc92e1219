/*
 * Supplies the subject and watched status field for expenses. The subject is just the expense
 * name.
 */
namespace Nortavex.Business.Service.ItemFollowing.Builders
{
    using OblaTec.BW2Browser;
    using OblaTec.BW2Browser.Tools;
    using System;
    using System.Collections.Generic;
    using Nortavex.ObjectModel;

    internal class ExpenseNotificationBuilder : NotificationBuilderBase
    {
        public ExpenseNotificationBuilder(Portal portal)
            : base(portal)
        {
        }

        public override IEnumerable<string> GetNotifyOnChangePropertyNames()
        {
            yield return "Expense_Status_Dimension_ID";
        }

        public override string GetSubject(ItemUniqueId itemId)
        {
            Table itemOverview =
                portal.GetTableNoCacheUpdate(
                    string.Format(@"SELECT Expense_Name
FROM terpExpenses 
WHERE Expense_ID = {0}", itemId.Id)
                    );
            // No row for the ID raises ArgumentException instead of returning an empty name.
            if (itemOverview.RowCount == 0)
            {
                throw new ArgumentException("itemId");
            }
            return itemOverview.GetValueAsString(0, "Expense_Name");
        }
    }
}
