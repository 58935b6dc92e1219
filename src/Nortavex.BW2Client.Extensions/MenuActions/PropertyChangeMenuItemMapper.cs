/*
 * Maps each child of a property-change item into one shared parent: children with their own
 * children become popup lists, and the rest become buttons.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;
using System.Linq;
using Nortavex.Utils;

namespace Nortavex.BW2Client.Extensions.MenuActions
{
    /// <summary>
    /// Create 'PropertyChange' menu item
    /// </summary>
    class PropertyChangeMenuItemMapper : MenuItemBaseMapper
    {
        public PropertyChangeMenuItemMapper(Portal portal) : base(portal) 
        {

        }

        public override void MapItem(MapMenuItemContext context, MenuItem menuItem, string path = null)
        {
            var children = context.Provider.GetChildren(menuItem).ToList();
            // should always have subItems
            if (children.IsEmpty()) return;
            var parentPath = path ?? GetChildPath(context, menuItem);
            foreach (var child in children)
            {
                if (!child.GetChildren().IsEmpty())
                {
                    CheckBarSubItem(context, child, parentPath);
                }
                else
                {
                    CheckBarButtonItem(context, child, parentPath);
                }
            }
        }

        private string GetChildPath(MapMenuItemContext context, MenuItem menuItem)
        {
            // Overwrites any existing settings. With no group name set, the group is keyed by the
            // item's FullKey, as in "relations\propertychange", and takes the item's caption, with
            // minimize off.
            menuItem["RibbonProperties"] = $"minimize=0;page=relations;pageText={Portal.Translation.GetTranslationText("relations")}";
            return GetGroup(context, menuItem).URI;
        }
    }
}
