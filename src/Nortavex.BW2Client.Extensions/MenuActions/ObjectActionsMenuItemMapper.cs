/*
 * Maps the children of an object-actions item one by one. Children whose key matches a lowercase
 * constant go to the nested mapper registered for it; the rest become buttons directly. A leaf
 * child becomes one button. A child with children contributes only those grandchildren that have a
 * caption key and no children of their own, placed in a group derived from that child. A caller's
 * path is handed unchanged to every nested mapper and button.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;
using System.Collections.Generic;
using System.Linq;
using Nortavex.Utils;

namespace Nortavex.BW2Client.Extensions.MenuActions
{
    /// <summary>
    /// Map 'ObjectActions' menu item for Business object
    /// </summary>
    class ObjectActionsMenuItemMapper : MenuItemBaseMapper
    {
        // some spesific menu items
        private const string AdditionalRelations = "additionalrelations";
        private const string Identifiers = "identifiers";
        private const string DocumentIdentifiers = "documentidentifiers";
        private const string DocumentAdditionalRelations = "documentadditionalrelations";
        private const string PropertyChange = "propertychange";
        private const string ReportsMenu = "reportsmenu";


        readonly IDictionary<string, MenuItemBaseMapper> mappers;

        public ObjectActionsMenuItemMapper(Portal portal) : base(portal) 
        {
            // chain of responsibility object dictionary
            var additional = new AdditionalRelationsMenuItemMapper(portal);
            // The dictionary uses the default case-sensitive comparer, so only child keys written
            // in lowercase match.
            mappers = new Dictionary<string, MenuItemBaseMapper>
            {
                [ReportsMenu] = new ReportsMenuItemMapper(portal),
                [PropertyChange] = new PropertyChangeMenuItemMapper(portal),
                [AdditionalRelations] = additional,
                [Identifiers] = additional,
                // documents have same names(keys)
                [DocumentAdditionalRelations] = additional,
                [DocumentIdentifiers] = additional,
            };
        }

        public override void MapItem(MapMenuItemContext context, MenuItem menuItem, string path = null)
        {
            foreach (var child in context.Provider.GetChildren(menuItem).ToList())
            {
                if (mappers.TryGetValue(child.Key, out var mapper))
                {
                    mapper.MapItem(context, child, path);
                }
                else
                {
                    if (child.GetChildren().IsEmpty())
                    {
                        CheckBarButtonItem(context, child, path);
                    }
                    else
                    {
                        var subItems = context.Provider.GetChildren(child)
                            .Where(i => !i.CaptionKey.IsEmpty() && i.GetChildren().IsEmpty()).ToList();
                        // The group is looked up or created before the sub-items are checked, so
                        // it exists even when none qualifies.
                        var actualPath = path ?? GetGroup(context, child).URI;
                        foreach (var subItem in subItems)
                        {
                            CheckBarButtonItem(context, subItem, actualPath);
                        }
                    }
                }
            }
        }
    }
}
