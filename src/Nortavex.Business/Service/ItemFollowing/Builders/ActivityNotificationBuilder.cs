/*
 * Supplies the notification subject for activity items, their Activity_Subject. Changes to status,
 * start, end or remarks are reported in status-update notifications.
 */
namespace Nortavex.Business.Service.ItemFollowing.Builders
{
    using OblaTec.BW2Browser;
    using OblaTec.BW2Browser.Tools;
    using System;
    using System.Collections.Generic;
    using Nortavex.ObjectModel;

    /// <summary>
    /// Formats notificaion message text for activity (appointment or task) item subscriptions
    /// </summary>
    internal class ActivityNotificationBuilder : NotificationBuilderBase
    {
        public ActivityNotificationBuilder(Portal portal)
            : base(portal)
        {
        }

        /// <summary>
        /// The order of these names is the order of the change lines in a notification.
        /// AppointmentNotificationBuilder appends one more name after them.
        /// </summary>
        public override IEnumerable<string> GetNotifyOnChangePropertyNames()
        {
            yield return "Activity_Status_Dimension_ID";
            yield return "Activity_DateStart";
            yield return "Activity_DateEnd";
            yield return "Activity_Remarks";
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
