/*
 * Supplies the subject and watched field for case items. The status dimension is the only change
 * reported, and the subject joins the case number and subject text.
 */
namespace Nortavex.Business.Service.ItemFollowing.Builders
{
    using OblaTec.BW2Browser;
    using OblaTec.BW2Browser.Tools;
    using System;
    using System.Collections.Generic;
    using Nortavex.ObjectModel;

    internal class CaseNotificationBuilder : NotificationBuilderBase
    {
        public CaseNotificationBuilder(Portal portal)
            : base(portal)
        {
        }

        public override IEnumerable<string> GetNotifyOnChangePropertyNames()
        {
            yield return "Case_Status_Dimension_ID";
        }

        public override string GetSubject(ItemUniqueId itemId)
        {
            Table itemOverview =
                portal.GetTableNoCacheUpdate(
                    string.Format(@"SELECT Case_Number, Case_Subject 
FROM terpCases 
WHERE Case_ID = {0}", itemId.Id)
                    );
            if (itemOverview.RowCount == 0)
            {
                // Raised when no case row has this ID.
                throw new ArgumentException("itemId");
            }
            // Example: number 1001 and subject Printer give "1001 - Printer".
            // ServiceOrderNotificationBuilder inherits this subject.
            return itemOverview.GetValueAsString(0, "Case_Number") + " - " + itemOverview.GetValueAsString(0, "Case_Subject");
        }
    }
}
