/*
 * Builds the ribbon model shared by the menu mappers, all held in the context's Pages dictionary.
 * Pages hold groups, and groups and popup lists hold links keyed by menu-item FullKey. Each host
 * has a backslash-joined URI made of the page name, the group name and then each popup key.
 * Subclasses place a link either in the group named by the item's ribbon settings or in the host
 * reached by walking a given path. Pages, groups and popups are created on first use and reused
 * afterward.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using Nortavex.Utils;
using DropDownButtonMenuItem = OblaTec.BW2Browser.Tools.DropDownButtonMenuItem;

namespace Nortavex.BW2Client.Extensions.MenuActions
{
    /// <summary>
    /// base chain of responsibility dispatcher mapper
    /// </summary>
    abstract class MenuItemBaseMapper
    {
        public MenuItemBaseMapper(Portal portal)
        {
            Portal = portal;
        }
        
        protected Portal Portal { get; }
        /// <summary>
        /// A non-empty path must be the URI of an existing group or popup; null or empty lets the
        /// item's ribbon settings choose the group.
        /// </summary>
        public abstract void MapItem(MapMenuItemContext context, MenuItem menuItem, string path = null);


        /// <summary>
        /// Adds a plain button link; dropDownItem is set only for entries of a drop-down, so the
        /// click goes through the drop-down that owns them.
        /// </summary>
        protected void CheckBarButtonItem(
            MapMenuItemContext context, 
            MenuItem menuItem,
            string path = null,
            DropDownButtonMenuItem dropDownItem = null)
        {
            MenuActionsBaseLinkedHostInfo group = path.IsEmpty() ? GetGroup(context, menuItem) : GetLinkedHost(context.Pages, path);
            // The duplicate check and the Add both use FullKey, so a repeat call is skipped.
            if (group.Links.ContainsKey(menuItem.FullKey)) return; // we don't need recreate items
            // The button URI extends its host URI: host "main\Delete" with FullKey "DeleteItem"
            // gives "main\Delete\DeleteItem". Images load at 16 and 32 pixels only when the item
            // has a picture.
            var action = new MenuActionsButtonInfo
            {
                MenuItemFullKey = menuItem.FullKey,
                ActionKey = menuItem.Key,
                URI = $"{group.URI}\\{menuItem.FullKey}",
                Image = menuItem.PictureID.IsEmpty()? null :Portal.Images.GetImage(menuItem.PictureID, new Size(16, 16)),
                LargeImage =menuItem.PictureID.IsEmpty()? null :Portal.Images.GetImage(menuItem.PictureID, new Size(32, 32)),
                Text = menuItem.CurrentCaption,
                Action = async (i, k) =>
                {
                    // The live item is looked up through the provider at click time. For a
                    // drop-down entry, the live drop-down first gets this entry as SelectedItem
                    // and is then clicked itself.
                    MenuItem actualItem = null;
                    if (dropDownItem != null)
                    {
                        var actualDropDown = context.Provider.GetActual(dropDownItem) as DropDownButtonMenuItem;
                        actualDropDown.SelectedItem = menuItem;
                        actualItem = actualDropDown;
                    }
                    else
                    {
                        actualItem = context.Provider.GetActual(menuItem);
                    }
                    actualItem?.Click();
                    await Task.CompletedTask;
                }
            };
            group.Links.Add(menuItem.FullKey, action);
        }

        /// <summary>
        /// Uses the same placement and click path as CheckBarButtonItem, but creates a toggle link
        /// carrying the item's current Checked state and a GroupIndex; here ActionKey receives the
        /// FullKey rather than the Key.
        /// </summary>
        protected void RadioBarButtonItem(
            MapMenuItemContext context,
            MenuItem menuItem,
            string path = null,
            DropDownButtonMenuItem dropDownItem = null)
        {
            MenuActionsBaseLinkedHostInfo group = path.IsEmpty() ? GetGroup(context, menuItem) : GetLinkedHost(context.Pages, path);
            if (group.Links.ContainsKey(menuItem.FullKey)) return; // we don't need recreate items

            var groupIndex = 0;
            if (context.Pages.Count > 0)
            {
                groupIndex = GetGroupIndex(context, menuItem.CurrentCaption);
            }
            var action = new MenuActionsCheckedButtonInfo
            {
                ActionKey = menuItem.FullKey,
                URI = $"{group.URI}\\{menuItem.FullKey}",
                Image = menuItem.PictureID.IsEmpty() ? null : Portal.Images.GetImage(menuItem.PictureID, new Size(16, 16)),
                LargeImage = menuItem.PictureID.IsEmpty() ? null : Portal.Images.GetImage(menuItem.PictureID, new Size(32, 32)),
                Text = menuItem.CurrentCaption,
                Action = async (i, k, c) =>
                {
                    MenuItem actualItem = null;
                    if (dropDownItem != null)
                    {
                        var actualDropDown = context.Provider.GetActual(dropDownItem) as DropDownButtonMenuItem;
                        actualDropDown.SelectedItem = menuItem;
                        actualItem = actualDropDown;
                    }
                    else
                    {
                        actualItem = context.Provider.GetActual(menuItem);
                    }
                    actualItem?.Click();
                    await Task.CompletedTask;
                },
                Checked = menuItem.Checked,
                GroupIndex = groupIndex
            };
            group.Links.Add(menuItem.FullKey, action);
        }



        /// <summary>
        /// Numbers groups from 1 across all pages in the dictionaries' enumeration order and
        /// returns the number of the group whose key equals the caption, or the total count if none
        /// does. For example, main {New, Delete} and relations {additionalRelations} give 2 for
        /// "Delete" and 3 for "X".
        /// </summary>
        private int GetGroupIndex(MapMenuItemContext context, string currentCaption)
        {
            var groupIndex = 0;
            foreach (var pair in context.Pages)
            {
                foreach (var groupPair in pair.Value.Groups)
                {
                    groupIndex++;
                    if (groupPair.Key == currentCaption)
                    {
                        return groupIndex;
                    }
                }
            }
            return groupIndex;
        }


        /// <summary>
        /// Adds a popup list with one button per non-separator child; grandchildren are not
        /// expanded, since each child goes through CheckBarButtonItem.
        /// </summary>
        protected void CheckBarSubItem(MapMenuItemContext context, MenuItem menuItem, string path = null)
        {
            var children = context.Provider.GetChildren(menuItem).Where(i => !i.IsSeparator).ToList();
            if (children.IsEmpty()) return; // we don't need empty lists
            MenuActionsBaseLinkedHostInfo group = path.IsEmpty() ? GetGroup(context, menuItem) : GetLinkedHost(context.Pages, path);
            MenuActionsSubInfo result = null;
            // An existing popup under this key is reused and only new child keys are added; a
            // button already under this key blocks the popup.
            if (group.Links.TryGetValue(menuItem.FullKey, out var info))
            {
                result = info as MenuActionsSubInfo;
                if (result == null) return; // menu item could be a button too
            }
            else
            {
                result = new MenuActionsSubInfo
                {
                    URI = $"{group.URI}\\{menuItem.FullKey}",
                    Image = menuItem.PictureID.IsEmpty() ? null : Portal.Images.GetImage(menuItem.PictureID, new Size(16, 16)),
                    LargeImage = menuItem.PictureID.IsEmpty() ? null : Portal.Images.GetImage(menuItem.PictureID, new Size(32, 32)),
                    Text = menuItem.CurrentCaption,
                    Links = new Dictionary<string, IMenuActionsItemLink>()
                    
                };
                group.Links.Add(menuItem.FullKey, result);
            }
            foreach (var child in children)
            {
                // Passing the popup URI as path makes GetLinkedHost walk page, group and popup to
                // find it again.
                CheckBarButtonItem(context, child, result.URI);
            }
        }

        /// <summary>
        /// Resolves the page first, then finds or creates the group. The name defaults to the
        /// item's FullKey and the caption to its caption; ribbon settings override both, the
        /// caption through translation.
        /// </summary>
        protected MenuActionsGroupInfo GetGroup(MapMenuItemContext context, MenuItem menuItem)
        {
            var groupName = menuItem.FullKey;
            var groupText = menuItem.CurrentCaption;
            var mapItemInfo = new MapMenuItemInfo(menuItem);
            var page = GetPage(context, mapItemInfo);
            if (!mapItemInfo.GroupName.IsEmpty())
            {
                groupName = mapItemInfo.GroupName;
            }
            // An existing group is returned unchanged, so only the item that first creates a group
            // sets its caption and minimize and reduce options.
            if (page.Groups.TryGetValue(groupName, out var item))  
            {
                return item;
            }
            if (!mapItemInfo.GroupText.IsEmpty())
            {
                groupText = Portal.Translation.GetTranslationText(mapItemInfo.GroupText);
            }

            item = new MenuActionsGroupInfo
            {
                URI = $"{page.URI}\\{groupName}",
                Text = groupText,
                AllowMinimize = mapItemInfo.AllowMinimize,
                AllowReduce = mapItemInfo.AllowReduce,
                Links = new Dictionary<string, IMenuActionsItemLink>()
            };
            page.Groups.Add(groupName, item);
            return item;
        }

        /// <summary>
        /// Page URI and key are both the page name: "main", captioned "Home", when the settings
        /// name none. Only the first item to name a page sets its caption.
        /// </summary>
        protected MenuActionsPageInfo GetPage(MapMenuItemContext context, MapMenuItemInfo info)
        {
            if (context.Pages.TryGetValue(info.PageName, out var item)) 
                return item;
            item = new MenuActionsPageInfo
            {
                URI = info.PageName,
                Text = info.PageText,
                Groups = new Dictionary<string, MenuActionsGroupInfo>()
            };
            context.Pages.Add(item.URI, item);
            return item;
        }

        /// <summary>
        /// The first segment names a page, the second a group, and any further segments name popups
        /// nested in that group. A path shorter than two segments, a missing segment or a button
        /// segment yields null.
        /// </summary>
        private MenuActionsBaseLinkedHostInfo GetLinkedHost(IDictionary<string, MenuActionsPageInfo> pages, string path)
        {
            if (path.IsEmpty()) return null;
            var uriItems = path.Split('\\');
            if (uriItems.Length < 2) return null;
            if (!pages.TryGetValue(uriItems[0], out var page)) return null;
            if (!page.Groups.TryGetValue(uriItems[1], out var group)) return null;
            if (uriItems.Length == 2) return group;
            return GetLinkedHost(group, uriItems.Skip(2).ToArray());
        }

        private MenuActionsBaseLinkedHostInfo GetLinkedHost(MenuActionsBaseLinkedHostInfo info, string[] uriItems)
        {
            if (uriItems.IsEmpty()) return null;
            if (!info.Links.TryGetValue(uriItems[0], out var item)) return null;
            if (!(item is MenuActionsBaseLinkedHostInfo linkedHost)) return null; // don't expand more
            if (uriItems.Length == 1) return linkedHost;
            return GetLinkedHost(linkedHost, uriItems.Skip(1).ToArray());
        }
    }
}
