/*
 * One notification row: numeric id, key, the subject and text the views bind as card fields, and
 * optional item and source item ids.
 */
using Nortavex.ObjectModel;

namespace Nortavex.Controls.Explorer.NotificationCenter
{
    public class NotificationViewItem
    {
        public long Id { get; set; }
        public string Key { get; set; }
        public string Subject { get; set; }
        public string Text{ get; set; }
        public ItemUniqueId? ItemId { get; set; }
        public ItemUniqueId? SourceItemId { get; set; }
    }
}
