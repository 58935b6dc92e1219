/*
 * Supplies the object-action menu for one item. The constructor fills an "ObjectActions" child of
 * the given root menu through ObjectActions.AddObjectActions and keeps it as the single top-level
 * entry. GetActual maps a menu item to the matching entry in that tree by full key, and
 * GetChildren exposes only usable children.
 */
using System.Collections;
using System.Collections.Generic;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using Nortavex.BW2Client.Extensions.MenuActions;
using Nortavex.Utils;

namespace Nortavex.Previews.Previewer.ListOfItems.Grid
{
    class MenuItemManager : IMenuItemsProvider
    {
        readonly MenuItem[] menuItems;
        const string ObjectActionsMenuItemName = "ObjectActions";

        public MenuItemManager(BusinessObjectInfo boi, IControlDataProvider dataProvider, long itemId, IDictionary propertiesDictionary, MenuItem rootMenuItem)
        {
            // Reuses an existing ObjectActions entry under the root or adds a new one, then clears
            // it so that entries left from earlier use are removed before the actions are added.
            MenuItem customMenuItems = rootMenuItem.get_KeyExists(ObjectActionsMenuItemName) ? rootMenuItem.get_Item(ObjectActionsMenuItemName) : rootMenuItem.Add(ObjectActionsMenuItemName, "GridObjectActions", string.Empty, string.Empty);

            customMenuItems.Clear();

            ObjectActions.AddObjectActions(
                    dataProvider,
                    boi,
                    itemId,
                    customMenuItems,
                    propertiesDictionary,
                    new ObjectActions.ObjectActionsRequestContext(false, false, false),
                    this);
        
            menuItems = new MenuItem[] { customMenuItems };
        }

        /// <summary>
        /// Falls back to the passed item when no entry in the tree has the same FullKey.
        /// </summary>
        public MenuItem GetActual(MenuItem item)
        {
            if(menuItems.IsEmpty())
            {
                return item;
            }

            return GetItemByFullKey(menuItems, item.FullKey) ?? item;
            
        }

        public IEnumerable<MenuItem> GetChildren(MenuItem menuItem)
        {
            return GetMenuActions(menuItem?.GetChildren());
        }

        public IEnumerable<MenuItem> GetMenuItems()
        {
            return menuItems;
        }

        /// <summary>
        /// Depth-first search: each item is compared before its children are searched, so the first
        /// match in that order wins.
        /// </summary>
        private MenuItem GetItemByFullKey(IEnumerable<MenuItem> menuItems, string fullKey)
        {
            if(menuItems.IsEmpty())
            {
                return null;
            }

            foreach (var menuItem in menuItems)
            {
                if(menuItem.FullKey == fullKey)
                {
                    return menuItem;
                }

                var item = GetItemByFullKey(menuItem.GetChildren(), fullKey);

                if(item != null)
                {
                    return item;
                }
            }

            return null;
        }

        private IEnumerable<MenuItem> GetMenuActions(IEnumerable<MenuItem> source)
        {
            if (source == null)
            {
                yield break;
            }

            foreach (var menuItem in source)
            {
                // Null items, disabled items and items with Size -1 are skipped; the sequence is
                // lazy, so the filter runs as the caller enumerates.
                if (menuItem != null && menuItem.Enabled && menuItem.Size != -1)
                {
                    yield return menuItem;
                }
            }
        }
    }
}
