using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;
using Nortavex.Utils;

namespace Nortavex.BW2Client.Extensions.MenuActions
{
    /// <summary>
    /// Default fallback of mapper
    /// It maps action if menu item is visible itself without parent
    /// Maps menu item as simple button
    /// </summary>
    class DefaultMenuItemMapper : MenuItemBaseMapper
    {
        public DefaultMenuItemMapper(Portal portal) : base(portal)
        {
        }

        public override void MapItem(MapMenuItemContext context, MenuItem menuItem, string path = null)
        {
            // Uncaptioned items and direct children of "Actions" are skipped; they must be mapped
            // explicitly.
            if (menuItem.CurrentCaption.IsEmpty() || menuItem.Parent?.Key == "Actions")
                return; // child menu item must be mapped explicitly
            CheckBarButtonItem(context, menuItem, path);
        }
    }
}
