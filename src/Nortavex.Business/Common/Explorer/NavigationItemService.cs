/*
 * Drives the explorer's navigation pane: it picks the navigation item and view to show, caches the
 * folder list of the active item, builds context-menu actions for items and folders, links items
 * to tag folders, and keeps counter captions and favorites up to date. The constructor subscribes
 * to count changes and to the portal's item created, deleted and updated events, and Dispose
 * detaches all of them. GetViewForShow sets the active item and its controller. GetItemFolders,
 * SetFolderViewForShow and the splitter methods then work through that controller, and the
 * folder-list and splitter methods act only for the item last passed to GetViewForShow. A change
 * to an item whose Boid is in folderBoids clears the whole folder cache and refreshes the
 * navigation control, so the next GetItemFolders asks the controller again.
 */
using OblaTec.BusinessSuite;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.Explorer;
using Nortavex.ObjectModel;
using BW2ItemPermission = Nortavex.ObjectModel.ItemPermission;

namespace Nortavex.Business.Common.Explorer
{
    internal class NavigationItemService : IDisposable
    {
        /// <summary>
        /// Folder lists keyed by navigation item BusinessObjectId. Each entry is a copy of a list
        /// the controller returned. GetItemFolders fills it, and OnItemEvent empties it completely,
        /// not per key.
        /// </summary>
        private readonly ConcurrentDictionary<long, List<NavigationItemFolderInfo>> itemFoldersCache = new ConcurrentDictionary<long, List<NavigationItemFolderInfo>>();
        /// <summary>
        /// Builds the counter definitions that AddCounter stores in counters.
        /// </summary>
        private readonly BusinessItemCountInfoFactory countInfoFactory;

        /// <summary>
        /// Counter definitions per navigation item, registered by AddCounter. InitNavigationItems
        /// passes them to countManager as items appear and disappear, and Dispose clears them.
        /// </summary>
        private readonly IDictionary<NavigationItemInfo, BusinessItemCountInfo> counters = new Dictionary<NavigationItemInfo, BusinessItemCountInfo>();
        private readonly IExplorerController explorerController;
        private readonly IBusinessItemCountManager countManager;
        /// <summary>
        /// Boids whose item events invalidate the folder cache: only the Tag and PersonalTag
        /// business objects. Events for any other Boid are ignored by OnItemEvent.
        /// </summary>
        private readonly HashSet<long> folderBoids = new HashSet<long>
        {
            Constants.Common.Objects.Tag.Id,
            Constants.Common.Objects.PersonalTag.Id
        };

        private readonly OblaTec.BW2Browser.Portal portal;
        /// <summary>
        /// Item and controller chosen by the last GetViewForShow. Both are null after a call with a
        /// null item, and every folder and splitter call is checked against or routed through them.
        /// </summary>
        private NavigationItemInfo activeNavigationItem;
        private INavigationItemController activeNavigationItemController;

        /// <summary>
        /// The count manager comes from the container, not from the caller, and is initialised
        /// before this instance subscribes to its change event.
        /// </summary>
        public NavigationItemService(OblaTec.BW2Browser.Portal portal, IExplorerController explorerController)
        {
            this.explorerController = explorerController;
            countManager = Nortavex.ContainerFactory.GetItem<IBusinessItemCountManager>();
            countInfoFactory = new BusinessItemCountInfoFactory(portal);
            this.portal = portal;

            countManager.Init();
            countManager.OnExplorerViewCountChanged += CountChanged;
            // These subscriptions make the portal's Application hold a reference to this instance
            // until Dispose removes them.
            this.portal.Application.ItemEventCreated += OnItemEventCreated;
            this.portal.Application.ItemEventDeleted += OnItemEventDeleted;
            this.portal.Application.ItemEventUpdated += OnItemEventUpdated;
        }

        /// <summary>
        /// Item marked as the startup view. The menu actions from GetNavigationItemActions set or
        /// clear it, LoadStartupItem reads it from user settings, and SaveStartupItem writes it
        /// back. Null means no startup item.
        /// </summary>
        public NavigationItemInfo StartupNavigationItem { get; set; }

        private void OnItemEventUpdated(ItemEventArgs e)
        {
            OnItemEvent(e, true);
        }

        private void OnItemEventDeleted(ItemEventArgs e)
        {
            OnItemEvent(e, false);
        }

        private void OnItemEventCreated(ItemEventArgs e)
        {
            OnItemEvent(e, false);
        }

        /// <summary>
        /// Created and deleted events always invalidate the cache for folder Boids. Updated events
        /// do so only when the event data has no "ChildItem" key. For example, an update carrying
        /// "ChildItem" leaves the cache and the control untouched, while the same update without
        /// that key clears the cache and refreshes.
        /// </summary>
        private void OnItemEvent(ItemEventArgs e, bool isUpdated)
        {
            if (!folderBoids.Contains(e.ItemId.Boid))
            {
                return;
            }
            if (isUpdated && e.ContainsKey("ChildItem"))
            {
                return;
            }

            // Clearing before the refresh means the control's reload finds no cached lists and
            // fetches fresh folders.
            itemFoldersCache.Clear();
            explorerController.RefreshNavigationControl();
        }

        /// <summary>
        /// Records the group as the last active group under its parent URI, then returns the item
        /// last activated in the group. On a first visit it uses the group's first item and
        /// remembers it. An empty Items collection makes First throw InvalidOperationException.
        /// </summary>
        public async Task<NavigationItemInfo> GetActiveItemForShow(IInteractive interactive, NavigationGroupInfo info)
        {
            if (info == null)
            {
                return null;
            }
            explorerController.LastActiveNavigationGroups[info.ParentURI] = info.URI;
            if (!explorerController.LastActivatedItems.TryGetValue(info.URI, out var item))
            {
                item = info.Items.First();
                explorerController.LastActivatedItems.Add(info.URI, item);
            }
            // Task.FromResult is already completed, so the method finishes synchronously.
            return await Task.FromResult(item);
        }

        /// <summary>
        /// Remembers the item as the last activated one in its group, then makes it active. A null
        /// item clears the active controller and yields no view.
        /// </summary>
        public async Task<INavigationItemView> GetViewForShow(IInteractive interactive, NavigationItemInfo info, NavigationControlInfo navigationControlInfo)
        {
            if (info != null)
            {
                explorerController.LastActivatedItems[info.GroupURI] = info;
            }
            activeNavigationItem = info;
            if (activeNavigationItem == null)
            {
                activeNavigationItemController = null;
                return null;
            }
            // The business item created for the item's BusinessObjectId serves as the controller
            // when it implements INavigationItemController. Otherwise it is wrapped in a
            // NavigationItemController that gets GetPopupMenuItems as its popup-menu source.
            var item = explorerController.Item.CreateItem(activeNavigationItem.BusinessObjectId);
            activeNavigationItemController = item as INavigationItemController;
            if (activeNavigationItemController == null)
            {
                activeNavigationItemController = new NavigationItemController(item, info, GetPopupMenuItems, navigationControlInfo);
            }
            return await activeNavigationItemController.GetView();
        }

        /// <summary>
        /// Returns an empty list for any item other than the active one. On a cache hit the cached
        /// folders go back through the controller's SetItemFolders. On a miss the controller loads
        /// them and a copy is cached.
        /// </summary>
        public async Task<NavigationItemFolderList> GetItemFolders(IInteractive interactive, NavigationItemInfo item)
        {
            if (activeNavigationItem != item)
            {
                return new NavigationItemFolderList();
            }
            NavigationItemFolderList list;
            if (!itemFoldersCache.TryGetValue(item.BusinessObjectId, out var items))
            {
                list = await activeNavigationItemController?.GetItemFolders(interactive);
                if (list != null)
                {
                    // A null list is not cached, so the next call asks the controller again. The
                    // update delegate returns the existing value, so an entry stored in the
                    // meantime wins over this one.
                    itemFoldersCache.AddOrUpdate(item.BusinessObjectId, new List<NavigationItemFolderInfo>(list), (key, oldValue) => oldValue);
                }
            }
            else
            {
                list = activeNavigationItemController?.SetItemFolders(new NavigationItemFolderList(items));
            }
            return list;
        }

        /// <summary>
        /// Does not check the active item. It relies on GetViewForShow having set a controller.
        /// </summary>
        public async Task SetFolderViewForShow(IInteractive interactive, NavigationItemFolderInfo folder)
        {
            await activeNavigationItemController.SetFolderViewForShow(interactive, folder);
        }

        /// <summary>
        /// Links each item to the folder with id folderId. Items are grouped by Boid, and each
        /// group is checked with two queries run in one GetTablesAsync call. All saves happen only
        /// after every group has been checked, so an IncompatibleTag exception from any group
        /// leaves nothing saved.
        /// </summary>
        public async Task SetFolder(IInteractive interactive, long folderId, IEnumerable<ItemUniqueId> itemIds)
        {
            var hasIgnored = false;
            var hasNoPermissions = false;
            var updateItems = new List<(ItemUniqueId ItemId, bool IsDocument)>();

            foreach (var groups in itemIds.GroupBy(i => i.Boid))
            {
                // Example: ids (5, A), (7, A) and (9, Document) form two groups. Group A queries
                // terpItemsAdditionalRelations with "5,7", and the document group queries
                // terpDocumentsLinks with "9".
                var _itemIds = groups.ToArray();
                var ids = _itemIds.Select(i => i.Id).ToArray();
                var _ids = string.Join(",", ids);
                // GetIdentifierSqlWhere builds a WHERE fragment from the group. Its [{IDFIELD}]
                // placeholder is then pointed at Dimension_ID, so correctTagSql returns a row only
                // if the folder matches that fragment.
                var _identifierSql = BusinessSuiteBase.GetIdentifierSqlWhere(null, _itemIds, "");
                var correctTagSql = $"SELECT Dimension_ID FROM terpDimensions WHERE Dimension_ID={folderId} AND {_identifierSql.Replace("[{IDFIELD}]", "Dimension_ID")}";
                var existingTagsSql = $"SELECT ItemAdditionalRelation_Item_ID FROM terpItemsAdditionalRelations WHERE ItemAdditionalRelation_Related_Item_ID = {folderId} AND ItemAdditionalRelation_Item_ID IN ({_ids})";
                var isDocument = groups.Key == Constants.DocumentManagement.Objects.Document.Id;
                // Documents are linked through document links rather than additional relations, so
                // the existing-link query switches table and columns.
                if (isDocument)
                {
                    existingTagsSql = $"SELECT DocumentLink_Document_ID FROM terpDocumentsLinks WHERE DocumentLink_Item_ID = {folderId} AND DocumentLink_Document_ID IN ({_ids})";
                }
                // Both queries go to the portal in one call, keyed by name, and the results come
                // back under the same keys.
                var tablesCache = new Dictionary<string, string>
                {
                    ["correctTagSql"] = correctTagSql,
                    ["existingTagsSql"] = existingTagsSql
                };
                var _tables = await explorerController.Item.Portal.GetTablesAsync(tablesCache);
                var correctTagTable = _tables["correctTagSql"];
                if (correctTagTable.RowCount == 0)
                {
                    throw new LocalizableException("IncompatibleTag");
                }
                // Any existing link sets only the flag for the "TagAlreadyExists" message. Ids are
                // not removed from the list here.
                hasIgnored = hasIgnored || _tables["existingTagsSql"].RowCount > 0;
                foreach (var itemId in _itemIds)
                {
                    var info = explorerController.Item.Portal.ConfigurationInfo.BusinessObjectInfos[itemId.Boid];
                    // Write permission is checked per item against its business object's security
                    // group. Items that fail only set hasNoPermissions and are skipped, and the
                    // rest are queued with their document flag.
                    if (!explorerController.Item.Portal.User.HasPermission(info.SecurityGroupGUID, BW2ItemPermission.Write, info, itemId.Id, explorerController.Item))
                    {
                        hasNoPermissions = true;
                    }
                    else
                    {
                        updateItems.Add((itemId, isDocument));
                    }
                }
            }

            // Each queued item gets a new link record: a DocumentLink for documents, an
            // AdditionalRelation otherwise. Each record is saved and closed immediately.
            foreach (var info in updateItems)
            {
                BusinessItem item = null;
                if (info.IsDocument)
                {
                    item = explorerController.Item.CreateItem(Constants.DocumentManagement.Objects.DocumentLink.Guid, false);
                    item.Properties["DocumentLink_Document_ID"].Value = info.ItemId.Id;
                    item.Properties["DocumentLink_Item_ID"].Value = folderId;
                }
                else
                {
                    item = explorerController.Item.CreateItem(Constants.Common.Objects.AdditionalRelation.Guid, false);
                    item.Properties["ItemAdditionalRelation_Item_ID"].Value = info.ItemId.Id;
                    item.Properties["ItemAdditionalRelation_Related_Item_ID"].Value = folderId;
                }
                item.SaveAndClose();
            }

            // The two messages are independent: when both flags are set, the already-exists notice
            // is shown before the permission notice.
            if (hasIgnored)
            {
                interactive.ShowInformation(new ShowInformationInfo
                {
                    Message = explorerController.Item.Portal.Translation.GetTranslationText("TagAlreadyExists")
                });
            }

            if (hasNoPermissions)
            {
                interactive.ShowInformation(new ShowInformationInfo
                {
                    Message = explorerController.Item.Portal.Translation.GetTranslationText("NoEditPermissionToAddTag")
                });
            }
        }

        /// <summary>
        /// The clearing list is processed before the inited list, so an item in both ends up
        /// registered with countManager again. Items without a registered counter are skipped in
        /// both loops.
        /// </summary>
        public void InitNavigationItems(IInteractive interactive, IEnumerable<NavigationItemInfo> clearingItems, IEnumerable<NavigationItemInfo> initedItems)
        {
            foreach (var item in clearingItems)
            {
                // Favorites and items with persistent counters keep counting even when cleared
                // from view.
                if (counters.ContainsKey(item) && !item.IsFavorite && !item.CounterIsPersistent)
                {
                    countManager.Remove(item);
                }
            }

            foreach (var item in initedItems)
            {
                if (counters.TryGetValue(item, out var info))
                {
                    countManager.Add(item, info);
                }
            }
        }

        /// <summary>
        /// Always returns three actions in this order: open in a new window, add or remove the
        /// favorite, and set or reset the startup view. Each lambda captures info, so it acts on
        /// this item whenever the menu entry is chosen.
        /// </summary>
        public ICollection<NavigationItemActionInfo> GetNavigationItemActions(IInteractive interactive, NavigationItemInfo info)
        {
            var list = new List<NavigationItemActionInfo>();
            list.Add(new NavigationItemActionInfo
            {
                Text = explorerController.Item.Portal.Translation.GetTranslationText("OpenInNewWindow"),
                Image = explorerController.Item.Portal.Images.GetImage("containerexpanded", new Size(16, 16)),
                Action = async i =>
                {
                    await explorerController.CreateAndShowItem(info.BusinessObjectId);
                }
            }
            );

            // Membership in FavoriteIds, keyed by item Id, decides which of the two favorite
            // actions is offered.
            if (!explorerController.FavoriteIds.ContainsKey(info.Id))
            {
                list.Add(new NavigationItemActionInfo
                {
                    Text = explorerController.Item.Portal.Translation.GetTranslationText("AddToFavorites"),
                    Image = explorerController.Item.Portal.Images.GetImage("favorites", new Size(16, 16)),
                    HasSeparator = true,
                    Action = async i =>
                    {
                        await AddToFavorites(i, info);
                    }
                }
                );
            }
            else
            {
                list.Add(new NavigationItemActionInfo
                {
                    Text = explorerController.Item.Portal.Translation.GetTranslationText("RemoveFromFavorites"),
                    Image = explorerController.Item.Portal.Images.GetImage("genfavouritesremove", new Size(16, 16)),
                    HasSeparator = true,
                    Action = async i =>
                    {
                        await RemoveFromFavorites(i, info);
                    }
                }
                );
            }
            // hasSeparator is always true, so the startup action always starts a new menu section.
            var hasSeparator = true;
            if (info == StartupNavigationItem)
            {
                list.Add(new NavigationItemActionInfo
                {
                    Text = explorerController.Item.Portal.Translation.GetTranslationText("ResetStartupView"),
                    Image = explorerController.Item.Portal.Images.GetImage("GenHomeReset", new Size(16, 16)),
                    HasSeparator = hasSeparator,
                    Action = async i =>
                    {
                        // Only the in-memory value changes here. It reaches user settings when
                        // SaveStartupItem runs.
                        StartupNavigationItem = null;
                        await Task.CompletedTask;
                    }
                }
                );
            }
            else
            {
                list.Add(new NavigationItemActionInfo
                {
                    Text = explorerController.Item.Portal.Translation.GetTranslationText("SetStartupView"),
                    Image = explorerController.Item.Portal.Images.GetImage("GenHome", new Size(16, 16)),
                    HasSeparator = hasSeparator,
                    Action = async i =>
                    {
                        StartupNavigationItem = info;
                        await Task.CompletedTask;
                    }
                }
                );
            }
            return list;
        }

        /// <summary>
        /// Removes the setting when no startup item is set, so LoadStartupItem later leaves the
        /// property unchanged instead of looking up a stale Id.
        /// </summary>
        public void SaveStartupItem()
        {
            if (StartupNavigationItem == null)
            {
                explorerController.Item.UserSettings.RemoveValue("StartupNavigationItem");
                return;
            }
            explorerController.Item.UserSettings.SetValue("StartupNavigationItem", StartupNavigationItem.Id);
        }

        public void LoadStartupItem(ILookup<long, NavigationItemInfo> items)
        {
            if (explorerController.Item.UserSettings.KeyExists("StartupNavigationItem"))
            {
                // The ILookup indexer returns an empty sequence for a missing key, so a stored Id
                // that matches no item sets the property to null rather than throwing.
                StartupNavigationItem = items[explorerController.Item.UserSettings.GetLong("StartupNavigationItem")].FirstOrDefault();
            }
        }

        public void AddCounter(NavigationItemInfo item, string sql, long counterBusinessObjectId)
        {
            // Dictionary.Add throws ArgumentException if the same item is registered twice.
            counters.Add(item, countInfoFactory.GetByNavigationItem(sql, item.BusinessObjectId, counterBusinessObjectId));
        }

        /// <summary>
        /// Being an iterator, this runs only when the caller enumerates it, including the business
        /// object lookup. Entries appear in fixed order for each action key the folder's business
        /// object defines; administrator-only entries follow, and the two link actions always come
        /// last.
        /// </summary>
        public IEnumerable<INavigationItemFolderMenuItem> GetNavigationItemFolderMenuItems(IInteractive interactive, NavigationItemFolderInfo folder)
        {
            var bo = explorerController.Item.Portal.ConfigurationInfo.BusinessObjectInfos[folder.BusinessObjectId];
            ActionInfo actionInfo = null;
            if (bo.ActionInfos.KeyExists("CreateChildIdentifier"))
            {
                actionInfo = bo.ActionInfos["CreateChildIdentifier"];
                // Creates an item of the folder's business object whose parent is this folder, and
                // shows it unsaved.
                yield return new NavigationItemFolderActionInfo
                {
                    Text = actionInfo.CurrentCaption,
                    Image = explorerController.Item.Portal.Images.GetImage(actionInfo.CurrentPictureID, new Size(16, 16)),
                    HasSeparator = true,
                    Action = async i =>
                    {
                        var item = explorerController.Item.CreateItem(folder.BusinessObjectId);
                        item.Properties["Dimension_Parent_Dimension_ID"].Value = folder.Id;
                        item.Show();
                        await Task.CompletedTask;
                    }
                };
            }
            if (bo.ActionInfos.KeyExists("CreateSiblingIdentifier"))
            {
                actionInfo = bo.ActionInfos["CreateSiblingIdentifier"];
                yield return new NavigationItemFolderActionInfo
                {
                    Text = actionInfo.CurrentCaption,
                    Image = explorerController.Item.Portal.Images.GetImage(actionInfo.CurrentPictureID, new Size(16, 16)),
                    HasSeparator = false,
                    Action = async i =>
                    {
                        // The source folder is opened read-only just to copy its parent and
                        // business-object GUID, and its picture comes from the business object's
                        // PictureKey. The finally block closes the source even if creating or
                        // showing the new item throws.
                        var sourceItem = explorerController.Item.OpenItem(folder.Id, folder.BusinessObjectId, BusinessItem.OpenStyle.OpenReadOnly);
                        try
                        {
                            var item = sourceItem.CreateItem(sourceItem.BusinessObject.ID);
                            item.Properties["Dimension_Parent_Dimension_ID"].Value = sourceItem.Properties["Dimension_Parent_Dimension_ID"].Value;
                            item.Properties["Dimension_Picturename"].Value = bo.PictureKey;
                            item.Properties["Identifier_BusinessObject_Guid"].Value = sourceItem.Properties["Identifier_BusinessObject_Guid"].Value;
                            item.Show();
                        }
                        finally
                        {
                            BusinessItem.CloseItemIfOpen(sourceItem);
                        }
                        await Task.CompletedTask;
                    }
                };
            }
            if (bo.ActionInfos.KeyExists("OpenDelails"))
            {
                actionInfo = bo.ActionInfos["OpenDelails"];
                yield return new NavigationItemFolderActionInfo
                {
                    Text = actionInfo.CurrentCaption,
                    Image = explorerController.Item.Portal.Images.GetImage(actionInfo.CurrentPictureID, new Size(16, 16)),
                    HasSeparator = false,
                    Action = async i =>
                    {
                        await explorerController.OpenAndShowItem(new ItemUniqueId(folder.Id, folder.BusinessObjectId));
                    }
                };
            }
            if (bo.ActionInfos.KeyExists("DeleteItem"))
            {
                actionInfo = bo.ActionInfos["DeleteItem"];
                yield return new NavigationItemFolderActionInfo
                {
                    Text = actionInfo.CurrentCaption,
                    Image = explorerController.Item.Portal.Images.GetImage(actionInfo.CurrentPictureID, new Size(16, 16)),
                    HasSeparator = false,
                    Action = async i =>
                    {
                        // Opens the folder for writing and lets DeleteWithQuestion handle
                        // confirmation. The finally block closes the item whether or not the user
                        // agrees.
                        var sourceItem = explorerController.Item.OpenItem(folder.Id, folder.BusinessObjectId, BusinessItem.OpenStyle.OpenForWrite);
                        try
                        {
                            sourceItem.DeleteWithQuestion();
                        }
                        finally
                        {
                            BusinessItem.CloseItemIfOpen(sourceItem);
                        }
                        await Task.CompletedTask;
                    }
                };
            }
            // The import, repair and hierarchy actions are offered only to portal administrators,
            // and each still needs its action key on the business object.
            if (explorerController.Item.Portal.User.IsPortalAdministrator)
            {
                if (bo.ActionInfos.KeyExists("ImportLibraryItem"))
                {
                    actionInfo = bo.ActionInfos["ImportLibraryItem"];
                    yield return new NavigationItemFolderActionInfo
                    {
                        Text = actionInfo.CurrentCaption,
                        Image = explorerController.Item.Portal.Images.GetImage(actionInfo.CurrentPictureID, new Size(16, 16)),
                        HasSeparator = true,
                        Action = async i =>
                        {
                            // Each administrator action opens the folder for writing as an
                            // Identifier, runs one operation, and closes the item in finally.
                            var item = explorerController.Item.OpenItem(folder.Id, folder.BusinessObjectId, BusinessItem.OpenStyle.OpenForWrite) as Identifier;
                            try
                            {
                                item.ImportLibraryItem();
                            }
                            finally
                            {
                                BusinessItem.CloseItemIfOpen(item);
                            }
                            await Task.CompletedTask;
                        }
                    };
                }
                if (bo.ActionInfos.KeyExists("RepairFolderImport"))
                {
                    actionInfo = bo.ActionInfos["RepairFolderImport"];
                    yield return new NavigationItemFolderActionInfo
                    {
                        Text = actionInfo.CurrentCaption,
                        Image = explorerController.Item.Portal.Images.GetImage(actionInfo.CurrentPictureID, new Size(16, 16)),
                        HasSeparator = true,
                        Action = async i =>
                        {
                            var item = explorerController.Item.OpenItem(folder.Id, folder.BusinessObjectId, BusinessItem.OpenStyle.OpenForWrite) as Identifier;
                            try
                            {
                                item.RepairFolderImport();
                            }
                            finally
                            {
                                BusinessItem.CloseItemIfOpen(item);
                            }
                            await Task.CompletedTask;
                        }
                    };
                }
                if (bo.ActionInfos.KeyExists("CreateExpandedHierarchy"))
                {
                    actionInfo = bo.ActionInfos["CreateExpandedHierarchy"];
                    yield return new NavigationItemFolderActionInfo
                    {
                        Text = actionInfo.CurrentCaption,
                        Image = explorerController.Item.Portal.Images.GetImage(actionInfo.CurrentPictureID, new Size(16, 16)),
                        HasSeparator = true,
                        Action = async i =>
                        {
                            var item = explorerController.Item.OpenItem(folder.Id, folder.BusinessObjectId, BusinessItem.OpenStyle.OpenForWrite) as Identifier;
                            try
                            {
                                item.CreateExpandedHierarchy();
                            }
                            finally
                            {
                                BusinessItem.CloseItemIfOpen(item);
                            }
                            await Task.CompletedTask;
                        }
                    };
                }
            }
            if (bo.ActionInfos.KeyExists("propertychange"))
            {
                actionInfo = bo.ActionInfos["propertychange"];
                // Builds a two-level submenu: property change, then Dimension_Active, then no and
                // yes. Each leaf opens the folder for writing, sets the flag, saves, and closes
                // the item.
                yield return new NavigationItemFolderSubMenuInfo
                {
                    Text = actionInfo.CurrentCaption,
                    Image = explorerController.Item.Portal.Images.GetImage(actionInfo.CurrentPictureID, new Size(16, 16)),
                    HasSeparator = true,
                    MenuItems = new INavigationItemFolderMenuItem[]
                    {
                        new NavigationItemFolderSubMenuInfo
                        {
                            Text = explorerController.Item.Portal.Translation.GetTranslationText("Dimension_Active"),
                            Image = explorerController.Item.Portal.Images.GetImage("Tristate", new Size(16, 16)),
                            MenuItems = new INavigationItemFolderMenuItem[]
                            {
                                new NavigationItemFolderActionInfo
                                {
                                    Text = explorerController.Item.Portal.Translation.GetTranslationText("no"),
                                    Image = explorerController.Item.Portal.Images.GetImage("false", new Size(16, 16)),
                                    Action = async i =>
                                    {
                                        var item = explorerController.Item.OpenItem(folder.Id, folder.BusinessObjectId, BusinessItem.OpenStyle.OpenForWrite);
                                        try
                                        {
                                            item.Properties["Dimension_Active"].Value = false;
                                            item.Save();
                                        }
                                        finally
                                        {
                                            BusinessItem.CloseItemIfOpen(item);
                                        }
                                        await Task.CompletedTask;
                                    }
                                },
                                new NavigationItemFolderActionInfo
                                {
                                    Text = explorerController.Item.Portal.Translation.GetTranslationText("yes"),
                                    Image = explorerController.Item.Portal.Images.GetImage("true", new Size(16, 16)),
                                    Action = async i =>
                                    {
                                        var item = explorerController.Item.OpenItem(folder.Id, folder.BusinessObjectId, BusinessItem.OpenStyle.OpenForWrite);
                                        try
                                        {
                                            item.Properties["Dimension_Active"].Value = true;
                                            item.Save();
                                        }
                                        finally
                                        {
                                            BusinessItem.CloseItemIfOpen(item);
                                        }
                                        await Task.CompletedTask;
                                    }
                                }
                            }
                        }
                    }
                };
            }
            yield return new NavigationItemFolderActionInfo
            {
                Text = explorerController.Item.Portal.Translation.GetTranslationText("CopyObjectLinkToEmail"),
                Image = explorerController.Item.Portal.Images.GetImage("GenLinkSend", new Size(16, 16)),
                HasSeparator = true,
                Action = async i =>
                {
                    // Starts a new email assigned to the current user whose HTML body holds the
                    // folder's link. The email is shown, not saved.
                    var link = GetBusinessItemLink(folder);
                    var item = explorerController.Item.CreateItem(explorerController.Item.Portal.EmailBusinessObjectGUID, false);
                    item.Properties["Activity_AssignedTo_Personnel_ID"].Value = explorerController.Item.Portal.User.ID;
                    item.Properties["Activity_Remarks"].Value = $"<html><body>&nbsp;{link.Html}&nbsp;</body></html>";
                    item.Show();
                    await Task.CompletedTask;
                }
            };
            yield return new NavigationItemFolderActionInfo
            {
                Text = explorerController.Item.Portal.Translation.GetTranslationText("CopyObjectLinkToClipboard"),
                Image = explorerController.Item.Portal.Images.GetImage("hyperlink", new Size(16, 16)),
                Action = async i =>
                {
                    var link = GetBusinessItemLink(folder);
                    // The HTML is converted to the clipboard's HTML format before storing, and
                    // plain text and RTF versions of the same link go into the same data object,
                    // so a paste target can pick any of them.
                    var htmlClipboardFormat = DevExpress.Office.Utils.ClipboardFormatHtmlHelper.GetHtmlClipboardFormat($"<html><body>{link.Html}</body></html>");
                    var dataObject = new System.Windows.Forms.DataObject();
                    dataObject.SetData(System.Windows.Forms.DataFormats.Text, link.Text);
                    dataObject.SetData(System.Windows.Forms.DataFormats.Html, htmlClipboardFormat);
                    dataObject.SetData(System.Windows.Forms.DataFormats.Rtf, link.Rtf);
                    System.Windows.Forms.Clipboard.SetDataObject(dataObject);
                    await Task.CompletedTask;
                }
            };
        }

        /// <summary>
        /// Ignored for any item other than the active one, so a stale item cannot write through
        /// another item's controller.
        /// </summary>
        public void SaveFolderSplitterPosition(IInteractive interactive, NavigationItemInfo item, int? value)
        {
            if (activeNavigationItem != item)
            {
                return;
            }
            activeNavigationItemController.SaveFolderSplitterPosition(interactive, value);
        }

        /// <summary>
        /// Returns null for any item other than the active one, the same as when no position is
        /// stored.
        /// </summary>
        public int? LoadFolderSplitterPosition(IInteractive interactive, NavigationItemInfo item)
        {
            if (activeNavigationItem != item)
            {
                return null;
            }
            return activeNavigationItemController.LoadFolderSplitterPosition(interactive);
        }

        /// <summary>
        /// Detaches the same handlers the constructor attached and clears the counter definitions,
        /// so later events and InitNavigationItems find nothing to act on. The active controller is
        /// disposed last.
        /// </summary>
        public void Dispose()
        {
            activeNavigationItem = null;
            portal.Application.ItemEventCreated -= OnItemEventCreated;
            portal.Application.ItemEventDeleted -= OnItemEventDeleted;
            portal.Application.ItemEventUpdated -= OnItemEventUpdated;

            if (countManager != null)
            {
                countManager.OnExplorerViewCountChanged -= CountChanged;
                counters.Clear();
            }
            activeNavigationItemController?.Dispose();
        }

        private BusinessItemLink GetBusinessItemLink(NavigationItemFolderInfo folder)
        {
            // Opens the folder read-only just to build the link and closes it in finally once the
            // link exists. The explicit cast throws InvalidCastException if the opened item is not
            // a BusinessSuiteBase.
            var item = (BusinessSuiteBase)explorerController.Item.OpenItem(folder.Id, folder.BusinessObjectId, BusinessItem.OpenStyle.OpenReadOnly);
            try
            {
                return item.CreateBusinessItemLink();
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(item);
            }
        }

        /// <summary>
        /// Offers at most one entry for a business object id. Id 0 yields nothing. An id in the
        /// user's create list yields a remove entry only if it is not also in the general list, and
        /// an id not in the user's list yields an add entry.
        /// </summary>
        private IEnumerable<PopupMenuItemInfo> GetPopupMenuItems(IInteractive interactive, long boId)
        {
            if (boId == 0)
            {
                yield break;
            }
            if (explorerController.Repository.ContainsInUserCreateBusinessObjectIds(boId))
            {
                if (!explorerController.Repository.ContainsInGeneralCreateBusinessObjectIds(boId))
                {
                    yield return new PopupMenuItemInfo
                    {
                        Key = $"RemoveFromCreateAction{boId}",
                        TranslationKey = "RemoveFromCreate",
                        ImageName = "delete",
                        Action = async i =>
                        {
                            // Each action updates the repository first and then the explorer's
                            // create actions, keyed by the id as text for removal.
                            await explorerController.Repository.RemoveUserCreateBusinessObjectId(boId);
                            explorerController.Info.RemoveCreateAction(boId.ToString(), "Create");
                        }
                    };
                }
            }
            else
            {
                yield return new PopupMenuItemInfo
                {
                    Key = $"AddToCreateAction{boId}",
                    TranslationKey = "AddToCreate",
                    ImageName = "AddItem",
                    Action = async i =>
                    {
                        await explorerController.Repository.AddUserCreateBusinessObjectId(boId);
                        explorerController.Info.AddCreateAction(explorerController.GetActionOfCreate(boId), "Create");
                    }
                };
            }
        }

        /// <summary>
        /// Rewrites the navigation item's caption with its count. Zero restores the plain caption,
        /// counts up to 100 are shown in bold, and larger counts are capped. For example, 42 gives
        /// "Caption &lt;b&gt;(42)&lt;/b&gt;" and 250 gives "Caption &lt;b&gt;(100+)&lt;/b&gt;".
        /// </summary>
        private void CountChanged(object sender, CountChangedEventArgs e)
        {
            // Only senders that are navigation items are handled. Any other sender is ignored.
            if (!(sender is NavigationItemInfo target))
            {
                return;
            }
            var info = explorerController.Item.Portal.ConfigurationInfo.BusinessObjectInfos[target.BusinessObjectId];
            if (e.Count == 0)
            {
                target.ChangeText(info.CurrentCaption);
                return;
            }
            var text = e.Count <= 100
                ? $"{info.CurrentCaption} <b>({e.Count})</b>"
                : $"{info.CurrentCaption} <b>({100}+)</b>";
            target.ChangeText(text);
        }

        /// <summary>
        /// The new favorite takes one more than the highest order number, or 0 when there are none.
        /// For example, order values {0, 1, 4} give 5. The ids are then saved in order-number
        /// sequence and the item is added to the favorites view.
        /// </summary>
        private async Task AddToFavorites(IInteractive interactive, NavigationItemInfo info)
        {
            if (explorerController.FavoriteIds.ContainsKey(info.Id))
            {
                return;
            }
            int maxNumber = 0;
            if (explorerController.FavoriteIds.Count > 0)
            {
                maxNumber = explorerController.FavoriteIds.Values.Max() + 1;
            }
            explorerController.FavoriteIds.Add(info.Id, maxNumber);
            var ids = explorerController.FavoriteIds.OrderBy(i => i.Value).Select(i => i.Key).ToList();
            await explorerController.Repository.SetUserFavoriteIds(ids);
            explorerController.Info.AddToFavorites(info);
        }

        /// <summary>
        /// Removing leaves gaps in the order numbers, such as {0, 4}, but sorting by value still
        /// keeps the remaining favorites in their earlier order for the saved list.
        /// </summary>
        private async Task RemoveFromFavorites(IInteractive interactive, NavigationItemInfo info)
        {
            if (!explorerController.FavoriteIds.ContainsKey(info.Id))
            {
                return;
            }
            explorerController.FavoriteIds.Remove(info.Id);
            var ids = explorerController.FavoriteIds.OrderBy(i => i.Value).Select(i => i.Key).ToList();
            await explorerController.Repository.SetUserFavoriteIds(ids);
            explorerController.Info.RemoveFromFavorites(info);
        }
    }
}
