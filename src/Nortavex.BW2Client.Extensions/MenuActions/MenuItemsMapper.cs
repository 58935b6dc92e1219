/*
 * Chooses a mapper for each top-level menu item and runs it against a fresh context, then returns
 * the pages built. Init must run first, since it creates the mappers; several keys share one
 * mapper instance.
 */
using OblaTec.BW2Browser;
using System.Collections.Generic;

namespace Nortavex.BW2Client.Extensions.MenuActions
{
    class MenuItemsMapper : IMenuItemsMapper
    {
        private DefaultMenuItemMapper defaultMenuItemMapper;
        private IDictionary<string, MenuItemBaseMapper> itemMappers;

        public void Init(Portal portal)
        {
            defaultMenuItemMapper = new DefaultMenuItemMapper(portal);
            var dropDownMapper = new DropDownMenuItemMapper(portal);
            var markMapper = new MarkMenuItemMapper(portal);
            var deleteMapper = new DeleteMenuItemMapper(portal);
            var radioMapper = new RadioMenuItemMapper(portal);
            
            itemMappers = new Dictionary<string, MenuItemBaseMapper>
            {
                ["ActionsMenuButton"] = new SkippedMenuItemMapper(portal),
                ["NewItem"] = dropDownMapper,
                ["DropDownNew"] = dropDownMapper,
                ["MarkItemRead"] = markMapper,
                ["MarkItemUnRead"] = markMapper,
                ["DeleteItem"] = deleteMapper,
                ["Delete"] = deleteMapper,
                ["ObjectActions"] = new ObjectActionsMenuItemMapper(portal),
                ["RadioItem"] = radioMapper
            };
        }

        public IEnumerable<MenuActionsPageInfo> GetMenuActionsPages(IMenuItemsProvider provider)
        {
            // A new context per call means pages from earlier calls never carry over.
            var context = new MapMenuItemContext(new Dictionary<string, MenuActionsPageInfo>(), provider);
            foreach (var item in provider.GetMenuItems())
            {
                var key = item.Key;
                MenuItemBaseMapper mapper;
                // Check-box items always go to the mapper under "RadioItem", whatever their key.
                if (item is OblaTec.BW2Browser.Tools.CheckBoxMenuItem)
                {
                    mapper = itemMappers["RadioItem"];
                }
                else
                {
                    // Keys are matched case-sensitively, and unmatched keys fall back to the
                    // default mapper.
                    if (!itemMappers.TryGetValue(key, out mapper))
                    {
                        mapper = defaultMenuItemMapper;
                    }
                }

                // No path is passed, so each top-level item's placement comes from its own ribbon
                // settings.
                mapper.MapItem(context, item);
            }

            // Pages come back in the dictionary's enumeration order.
            return context.Pages.Values;
        }
    }
}
