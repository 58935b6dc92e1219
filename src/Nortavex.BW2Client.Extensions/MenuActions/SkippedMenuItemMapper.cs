using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.BW2Client.Extensions.MenuActions
{
    /// <summary>
    /// Skip mapping for some menu items, mostly because they work by default or in error state
    /// </summary>
    class SkippedMenuItemMapper : MenuItemBaseMapper
    {
        public SkippedMenuItemMapper(Portal portal) : base(portal)
        {
        }

        /// <summary>
        /// Deliberately empty, so items routed here never appear on the ribbon.
        /// </summary>
        public override void MapItem(MapMenuItemContext context, MenuItem menuItem, string path = null)
        {
        }
    }
}
