/*
 * Maps an item with exactly two children into two popup lists under one shared parent; any other
 * child count maps nothing.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;
using Nortavex.Utils;

namespace Nortavex.BW2Client.Extensions.MenuActions
{
    /// <summary>
    /// Map 'Identifiers' or 'AdditionalRelations' menu item for Business object
    /// </summary>
    class AdditionalRelationsMenuItemMapper : MenuItemBaseMapper
    {
        public AdditionalRelationsMenuItemMapper(Portal portal) : base(portal)
        {
        }

        public override void MapItem(MapMenuItemContext context, MenuItem menuItem, string path = null)
        {
            var children = menuItem.GetChildren();
            // should always have 2 subItems
            if (children.Length != 2) return;
            // A caller-supplied path wins; otherwise the parent group comes from the item's ribbon
            // settings.
            var parentPath = path ?? GetChildPath(context, menuItem);
            // Both children receive the same parentPath, so their popups sit side by side in one
            // host.
            CheckBarSubItem(context, children[0], parentPath);
            CheckBarSubItem(context, children[1], parentPath);
        }

        // parent menu item does NOT contain 'RibbonProperties'
        private string GetChildPath(MapMenuItemContext context, MenuItem menuItem)
        {
            if (menuItem["RibbonProperties"] is string value && !value.IsEmpty())
            {
                return GetGroup(context, menuItem).URI;
            }
            // Missing settings are written onto the item before GetGroup reads them, giving the
            // group URI "relations\additionalRelations" with translated page and group captions.
            menuItem["RibbonProperties"] =
                $"page=relations;pageText={Portal.Translation.GetTranslationText("relations")};" +
                $"group=additionalRelations;groupText={Portal.Translation.GetTranslationText("additionalRelations")}";
            return GetGroup(context, menuItem).URI;
        }
    }
}
