/*
 * Email items are read from the activities table for their subject. No fields are watched, so
 * status-update notifications for emails carry no change lines.
 */
namespace Nortavex.Business.Service.ItemFollowing.Builders
{
    using OblaTec.BW2Browser;
    using OblaTec.BW2Browser.Tools;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using Nortavex.ObjectModel;

    internal class EmailNotificationBuilder : NotificationBuilderBase
    {
        public EmailNotificationBuilder(Portal portal)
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
                    string.Format(@"SELECT Activity_Subject
FROM terpActivities 
WHERE Activity_ID = {0}", itemId.Id)
                    );
            // An ID with no activity row raises ArgumentException.
            if (itemOverview.RowCount == 0)
            {
                throw new ArgumentException("itemId");
            }
            return itemOverview.GetValueAsString(0, "Activity_Subject");
        }
    }
}
