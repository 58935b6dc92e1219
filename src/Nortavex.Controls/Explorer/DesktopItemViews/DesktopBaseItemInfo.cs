/*
 * Base data for a desktop item: its unique id and a service action string.
 */
using Nortavex.ObjectModel;

namespace Nortavex.Controls.Explorer.DesktopItemViews
{
    public abstract class DesktopBaseItemInfo
    {
        public ItemUniqueId ItemId { get; set; }
        public string ServiceAction { get; set; }
    }
}
