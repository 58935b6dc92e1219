/*
 * Attaches custom actions to a tree grid. Each action becomes a menu item registered on the
 * container's business item and placed in one new toolbar cell, and clicks run through
 * ExecuteAsInteractive. An action that carries a refresh delegate is run once at setup and again
 * whenever the selected row changes or the grid data is refreshed, so its menu item can update
 * state such as Enabled. Actions flagged as popup items are also copied into the grid's context
 * menu each time that menu opens.
 */
using System;
using System.Collections.Generic;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Tools;
using Nortavex.Utils;

namespace Nortavex.BW2Client.Extensions
{
    namespace Grid
    {
        public static class ItemActionExtensions
        {
           
            #region Extension methods
            
            #region AddItemAction(s)

            /// <summary>
            /// Adds all given actions in one call. A null source or an empty items array throws
            /// ArgumentNullException before anything is created.
            /// </summary>
            public static void AddItemActions(this TreeGrid source, params ItemActionInfo[] items)
            {
                if (source == null) 
                    throw new ArgumentNullException(nameof(source));
                if (items.IsEmpty())
                    throw new ArgumentNullException(nameof(items));
                // Each menu item is paired with its refresh delegate so that the selection and
                // data-refresh handlers below can replay every refresh together.
                Dictionary<MenuItem, Action<IInteractive, MenuItem>> refreshItems = new Dictionary<MenuItem, Action<IInteractive, MenuItem>>();
                List<MenuItem> popupItems = new List<MenuItem>();


                ToolBar sourceToolBar = source.ToolBar;
                // One cell is added per call, so all actions passed together share one toolbar
                // group.
                int newCell = sourceToolBar.AddCell(false);

                foreach (ItemActionInfo info in items)
                {
                    // A GUID suffix keeps menu names distinct even when several calls or grids add
                    // actions with the same caption.
                    string newMenuItemName = $"{source.Name}-{Guid.NewGuid()}";
                    MenuItem menuItem = source.Container.BusinessItem.Menus.Add(newMenuItemName, info.Caption, info.PictureKey);
                    menuItem.OnClick += (s, e) => source.Container.BusinessItem.ExecuteAsInteractive<IInteractive>(i => info.InvokeAction(i, menuItem));
                    if (info.RefreshAction != null)
                    {
                        // The refresh runs once at setup so the item's initial state matches the
                        // current selection before any grid event fires.
                        source.Container.BusinessItem.ExecuteAsInteractive<IInteractive>(i => info.RefreshAction(i, menuItem));
                        refreshItems.Add(menuItem, info.RefreshAction);
                    }
                    sourceToolBar.Add(menuItem, false, newCell);
                    if (info.IsPopupMenu)
                    {
                        popupItems.Add(menuItem);
                    }
                }

                if (!refreshItems.IsEmpty())
                {
                    source.SelectedItemIDChanged +=
                        (s, e) =>
                        {
                            foreach (var item in refreshItems)
                            {
                                source.Container.BusinessItem.ExecuteAsInteractive<IInteractive>(i => item.Value(i, item.Key));
                            }
                        };
                    source.DataRefreshed +=
                        s =>
                        {
                            foreach (var item in refreshItems)
                            {
                                source.Container.BusinessItem.ExecuteAsInteractive<IInteractive>(i => item.Value(i, item.Key));
                            }
                        };
                }

                if (popupItems.IsEmpty())
                    return;
                // Popup items are added fresh each time the menu opens, so each item's current
                // Enabled value decides whether it appears.
                source.ShowPopupMenu += (s, e) =>
                {
                    bool isSeparatorAdded = false;
                    foreach (MenuItem item in popupItems)
                    {
                        if (!item.Enabled)
                            continue;
                        // A separator goes in only before the first enabled item, so a popup in
                        // which every item is disabled gets neither a separator nor items.
                        if (!isSeparatorAdded)
                        {
                            e.MenuBar.AddSeparator();
                            isSeparatorAdded = true;
                        }
                        e.MenuBar.Add(item);
                    }
                };
            }

            #endregion
            
            #endregion
        }
    }
}
