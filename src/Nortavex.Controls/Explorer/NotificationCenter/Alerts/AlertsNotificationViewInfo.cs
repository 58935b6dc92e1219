/*
 * Alert notification view settings: a context button image plus per-item close and show-detail
 * actions, added to the generic notification view info over NotificationViewItem.
 */
using Nortavex.Controls.Helpers;
using System.Drawing;

namespace Nortavex.Controls.Explorer.NotificationCenter.Alerts
{
    public class AlertsNotificationViewInfo : NotificationViewInfo<NotificationViewItem>
    {
        public Image ContextButtonImage { get; set; }
        public ItemActionInfo<NotificationViewItem> ItemCloseActionInfo { get; set; }
        public ItemActionInfo<NotificationViewItem> ItemShowDetailActionInfo { get; set; }
    }
}
