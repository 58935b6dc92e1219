/*
 * Adds the callbacks a view needs: an async loader returning the items for an IInteractive, and an
 * async action that opens one item.
 */
using OblaTec.BW2Browser;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Nortavex.Controls.Explorer.NotificationCenter
{
    public class NotificationViewInfo<TItemInfo> : NotificationViewInfo
        where TItemInfo : NotificationViewItem
    {
        public Func<IInteractive, Task<IEnumerable<TItemInfo>>> GetNotificationViewItemsFunc { get; set; }
        public Func<IInteractive, TItemInfo, Task> OpenItemAction { get; set; }
    }
}
