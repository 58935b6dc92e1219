/*
 * Builds "new item" toolbar drop-downs and add/remove relation menus for a tree grid from lists of
 * configuration GUIDs, using the portal's configuration and the current user's permissions. Each
 * entry is looked up first as a business object and then as a business object group, and supplies
 * the caption and picture keys. An empty entry or "---" becomes a separator. The toolbar path
 * silently skips unknown entries. The shared-action path throws on them and builds keys of the
 * form itemrelation:{add|remove}:{relation}:{createObject}.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using System;
using System.Collections.Generic;
using System.Linq;
using Nortavex.ObjectModel;
using Nortavex.Utils;

namespace Nortavex.Business.Common
{
    public class AdditionalRelationController : IAdditionalRelationController
    {
        private readonly Portal portal;

        public AdditionalRelationController(Portal portal)
        {
            this.portal = portal;
        }

        /// <summary>
        /// Each entry is reduced to its last path segment before lookup. Business objects need
        /// Append permission for the current user, while groups are added without a permission
        /// check.
        /// </summary>
        public void AddAdditionalToolbarItems(TreeGrid tg, string[] additionalToolBarItems, bool renderAsNewToolbar = false)
        {
            var toolbarCell = tg.ToolBar.AddCell(renderAsNewToolbar);
            var additionalItems = new List<MenuItem>();
            // The entry is cut after its last '/' and then after its last '>', so "a/b>c" is
            // looked up as "c" and a plain GUID stays as it is.
            foreach (var info in additionalToolBarItems.Select(guid => guid.Split('/').Last().Split('>').Last()))
            {
                if (string.IsNullOrEmpty(info) || info == "---")
                {
                    additionalItems.Add(tg.MenuItem.AddSeparatorItem());
                    continue;
                }

                if (portal.ConfigurationInfo.BusinessObjectInfos.Exists(info))
                {
                    var objectInfo = portal.ConfigurationInfo.BusinessObjectInfos[info];
                       
                    if (portal.User.HasPermissionStatic(objectInfo.SecurityGroupGUID, ItemPermission.Append))
                    {
                        additionalItems.Add(GetToolbarItem(tg, "Create:" + info, objectInfo.CaptionKey, objectInfo.PictureKey));
                    }

                    continue;
                }

                // An entry that is neither a known business object nor a known group falls through
                // and adds nothing.
                if (portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(info))
                {
                    var objectGroupInfo = portal.ConfigurationInfo.BusinessObjectGroupInfos[info];
                    additionalItems.Add(GetToolbarItem(tg, "Create:" + info, objectGroupInfo.CaptionKey, objectGroupInfo.PictureKey));
                }
            }

            // The existing "NewItem" entry is removed before the empty check, so a list that
            // yields no items leaves the grid with no new-item button at all.
            tg.MenuItem.FindMenuItem("NewItem")?.Remove();
            // No drop-down is added when no entry produced an item, for example when every
            // object was filtered by permission.
            if (additionalItems.Count == 0)
            {
                return;
            }

            // The first collected item becomes both the selected drop-down entry and the button's
            // direct action, so the order of additionalToolBarItems decides the default.
            var newMenuItem = tg.MenuItem.AddDropDownButton("NewItem", additionalItems.ToArray(), string.Empty);
            newMenuItem.SelectedItem = newMenuItem.DropDownItems[0];
            newMenuItem.ButtonItem = newMenuItem.SelectedItem;
            tg.ShowTBNew = true;
        }

        /// <summary>
        /// Reuses the ":AddMultiItemRelation" and ":RemoveMultiItemRelation" sub-menus if they
        /// exist, so repeated calls append to the same menus instead of creating duplicates.
        /// </summary>
        public void AddSharedMultiItemRelationAction(SharedActions sharedActions, string[] additionalRelations, MenuItem rootMenuItem, string createObjectGuid)
        {
            var addMenuItem = rootMenuItem.FindMenuItem(":AddMultiItemRelation") ??
                                        rootMenuItem.Add(":AddMultiItemRelation", "AddItems", "additem");
            var removeMenuItem = rootMenuItem.FindMenuItem(":RemoveMultiItemRelation") ??
                                        rootMenuItem.Add(":RemoveMultiItemRelation", "RemoveItems", "removeitem");

            // Both key lists are built before either menu is filled, so an unknown GUID throws
            // before any action is added to either menu.
            var addActionKeys = GetAddMultiItemRelationActionsData(additionalRelations, createObjectGuid);
            var removeActionKeys = GetRemoveMultiItemRelationActionsData(additionalRelations, createObjectGuid);
            AddMenuItems(sharedActions, addMenuItem, addActionKeys);
            AddMenuItems(sharedActions, removeMenuItem, removeActionKeys);
        }

        private void AddMenuItems(SharedActions sharedActions, MenuItem rootMenuItem,
            IReadOnlyCollection<ChildActionInfo> menuItems)
        {
            foreach (var item in menuItems)
            {
                if (item is SeparatorActionItem)
                {
                   rootMenuItem.AddSeparator();
                }
                else
                {
                    sharedActions.AddSharedActionToMenu(rootMenuItem, item.Key, item.CaptionKey, item.PictureKey, "");
                }
            }
        }

        public IReadOnlyCollection<ChildActionInfo> GetAddMultiItemRelationActionsData(string[] additionalRelations, string createObjectGuid)
        {
            return GetSharedMultiItemRelationActionKeys(additionalRelations, "add", createObjectGuid);
        }

        public IReadOnlyCollection<ChildActionInfo> GetRemoveMultiItemRelationActionsData(string[] additionalRelations, string createObjectGuid)
        {
            return GetSharedMultiItemRelationActionKeys(additionalRelations, "remove", createObjectGuid);
        }

        /// <summary>
        /// prefix and createObjectGuid go into the key. For example, relation R with prefix "add"
        /// and create object C gives "itemrelation:add:R:C".
        /// </summary>
        private IReadOnlyCollection<ChildActionInfo> GetSharedMultiItemRelationActionKeys(string[] additionalRelations, string prefix, string createObjectGuid)
        {
            var sharedActionKeys = new List<ChildActionInfo>();
            foreach(var relationGuid in additionalRelations)
            {
                if (relationGuid == "---" || relationGuid.IsEmpty())
                {
                    sharedActionKeys.Add(new SeparatorActionItem());
                    continue;
                }

                string pictureKey = string.Empty;
                string captionKey = string.Empty;
                if (portal.ConfigurationInfo.BusinessObjectInfos.Exists(relationGuid))
                {
                    var info = portal.ConfigurationInfo.BusinessObjectInfos[relationGuid];
                    pictureKey = info.PictureKey;
                    captionKey = info.CaptionKey;
                }
                else if (portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(relationGuid))
                {
                    var info = portal.ConfigurationInfo.BusinessObjectGroupInfos[relationGuid];
                    pictureKey = info.PictureKey;
                    captionKey = info.CaptionKey;
                }
                else
                {
                    // An unknown GUID ends the whole call here, unlike the toolbar path, which
                    // skips such entries.
                    throw new ArgumentException($"Сouldn't process the guid: {relationGuid}");
                }

                sharedActionKeys.Add(new ChildActionInfo
                {
                    Key = $"itemrelation:{prefix}:{relationGuid}:{createObjectGuid}",
                    CaptionKey = captionKey,
                    PictureKey = pictureKey
                });
            }

            return sharedActionKeys;
        }

        /// <summary>
        /// Returns the existing item when the key is already registered, so the same "Create:" key
        /// never appears twice in the grid's menu.
        /// </summary>
        private MenuItem GetToolbarItem(TreeGrid tg, string key, string captionKey, string pictureKey)
        {
            if (tg.MenuItem.get_KeyExists(key))
            {
                return tg.MenuItem.get_Item(key);
            }

            return tg.MenuItem.Add(key, captionKey, pictureKey, string.Empty);
        }
    }
}
