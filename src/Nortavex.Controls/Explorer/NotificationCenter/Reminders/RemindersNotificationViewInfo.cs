/*
 * Reminder view settings: a context button image and the item actions for the cards.
 * DeleteFocusedItem raises an internal event; the reminders view handles it by deleting its
 * focused card and reporting the new count.
 */
using Nortavex.Controls.Helpers;
using System;
using System.Collections.Generic;
using System.Drawing;

namespace Nortavex.Controls.Explorer.NotificationCenter.Reminders
{
    public class RemindersNotificationViewInfo : NotificationViewInfo<NotificationViewItem>
    {
        internal event Action OnDeleteFocusedItem;

        public Image ContextButtonImage { get; set; }
        public ICollection<ItemActionInfo<NotificationViewItem>> ItemActions { get; set; }

        public void DeleteFocusedItem()
        {
            OnDeleteFocusedItem?.Invoke();
        }
    }
}
