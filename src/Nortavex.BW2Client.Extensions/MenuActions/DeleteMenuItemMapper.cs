/*
 * Maps a delete item as a plain button after overwriting its ribbon settings, so without a path it
 * lands in the Delete group of the default "main" page with minimize and reduce turned off.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.BW2Client.Extensions.MenuActions
{
    /// <summary>
    /// Create Delete menu item
    /// </summary>
    class DeleteMenuItemMapper : MenuItemBaseMapper
    {
        public DeleteMenuItemMapper(Portal portal) : base(portal)
        {
        }

        public override void MapItem(MapMenuItemContext context, MenuItem menuItem, string path = null)
        {
            menuItem["RibbonProperties"] = "minimize=0;reduce=0;group=Delete;groupText=Delete";
            CheckBarButtonItem(context, menuItem, path);
        }
    }
}
