/*
 * User notification view settings: the context button image and the item actions the user
 * notifications view attaches to each card.
 */
using Nortavex.Controls.Helpers;
using System.Collections.Generic;
using System.Drawing;

namespace Nortavex.Controls.Explorer.NotificationCenter.UserNotifications
{
    public class UserNotificationsNotificationViewInfo : NotificationViewInfo<NotificationViewItem>
    {
        public Image ContextButtonImage { get; set; }
        public ICollection<ItemActionInfo<NotificationViewItem>> ItemActions { get; set; }
    }
}
