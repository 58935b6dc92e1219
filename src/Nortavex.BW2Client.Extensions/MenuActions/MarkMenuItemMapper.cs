/*
 * Maps mark-as-read and mark-as-unread items as plain buttons sharing one ReadUnread group;
 * without a path, the group caption is the translation of "GridEnableMarkAsReadUnread", and
 * minimize and reduce are off.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.BW2Client.Extensions.MenuActions
{
    /// <summary>
    /// Create Mark menu item
    /// </summary>
    class MarkMenuItemMapper : MenuItemBaseMapper
    {
        public MarkMenuItemMapper(Portal portal) : base(portal)
        {
        }

        public override void MapItem(MapMenuItemContext context, MenuItem menuItem, string path = null)
        {
            menuItem["RibbonProperties"] = "minimize=0;reduce=0;group=ReadUnread;groupText=GridEnableMarkAsReadUnread";
            CheckBarButtonItem(context, menuItem, path);
        }
    }
}
