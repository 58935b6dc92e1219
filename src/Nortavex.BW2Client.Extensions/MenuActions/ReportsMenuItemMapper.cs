/*
 * Maps the reports item as a popup list of buttons for its non-separator children, placed at the
 * given path or in its own group.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.BW2Client.Extensions.MenuActions
{
    class ReportsMenuItemMapper : MenuItemBaseMapper
    {
        public ReportsMenuItemMapper(Portal portal) : base(portal)
        {
        }

        public override void MapItem(MapMenuItemContext context, MenuItem menuItem, string path = null) 
            => CheckBarSubItem(context, menuItem, path);
    }

}
