/*
 * Base settings for a notification view: caption texts, plus RefreshItems and RefreshItem, which
 * let callers trigger refreshes by raising internal events that the views subscribe to. With no
 * subscriber, both calls do nothing.
 */
using OblaTec.BW2Browser;
using System;

namespace Nortavex.Controls.Explorer.NotificationCenter
{
    public abstract class NotificationViewInfo
    {
        internal event Action OnRefreshItems;
        internal event Action<long> OnRefreshItem;

        public string Text { get; set; }
        public string EditSwitchText { get; set; }
        public string SelectAllButtonText { get; set; }

        public void RefreshItems()
        {
            OnRefreshItems?.Invoke();
        }

        public void RefreshItem(long id)
        {
            OnRefreshItem?.Invoke(id);
        }
    }
}
