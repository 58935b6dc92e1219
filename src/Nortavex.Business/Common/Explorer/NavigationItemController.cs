/*
 * Connects a business item to its explorer navigation view, loads the item's tag folders, keeps
 * per-folder item counts in the folder captions, and stores the menu layout and folder splitter
 * position in the item's user settings. GetView initializes the view with a reference back to this
 * controller. GetItemFolders then loads folders through LoadFoldersFromDatabase and hands them to
 * SetItemFolders. For inbox items, SetItemFolders registers the folder tag ids with a shared count
 * manager, whose count events arrive in CountChanged and rewrite folder captions. Dispose detaches
 * the count handler, disposes the view and closes the item.
 */
namespace Nortavex.Business.Common.Explorer
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Linq;
    using System.Text;
    using System.Threading.Tasks;
    using Nortavex.Controls.Explorer;
    using Nortavex.Controls.MenuActions;
    using OblaTec.BW2Browser;
    using OblaTec.BW2Browser.BusinessObjects;
    using static OblaTec.BW2Browser.ImageCache;
    using OblaTec.BW2Browser.Infos;
    using OblaTec.BusinessSuite;
    using Nortavex.ObjectModel;
    using Nortavex.Utils;

    internal class NavigationItemController : INavigationItemController, IMenuActionsController
    {
        /// <summary>
        /// Caps both the TOP of the generated count query and the limit passed to the count manager
        /// when tag folders are registered.
        /// </summary>
        private const int tagFoldersCountLimit = 10000;

        private readonly BusinessItem item;
        private readonly NavigationItemInfo info;
        private readonly IBW2NavigationItemView view;
        /// <summary>
        /// Keyed by business object id; only items whose BusinessObject.ID is a key get folder
        /// counts, and both keys map to GetFolderCountSql.
        /// </summary>
        private readonly IDictionary<long, Func<string>> countFolderSqlFuncs;
        private readonly Func<IInteractive, long, IEnumerable<PopupMenuItemInfo>> getPopupMenuItemsFunc;
        private IBusinessItemCountManager countManager;
        private NavigationItemFolderList folderItems = new NavigationItemFolderList();
        /// <summary>
        /// Rebuilt from folderItems by InitCountManagerForFolders and reset to null by
        /// SetItemFolders, so it stays null for items without a count SQL function; CountChanged
        /// uses it to find a folder by tag id.
        /// </summary>
        private IDictionary<long, NavigationItemFolderInfo> folders = new Dictionary<long, NavigationItemFolderInfo>();
        private NavigationControlInfo navigationControlInfo;

        private const string MenuActionsLayoutKey = "MenuActionsLayoutKey";
        private const string FolderSplitterPositionKey = "FolderSplitterPositionKey";
        /// <summary>
        /// Matched as an exact string in SQL and replaced with "0 = 0", which drops the filter that
        /// hides activities related to identifiers; any difference in spacing or case means no
        /// replacement happens.
        /// </summary>
        private const string excludeFolderSqlCondition = "NOT EXISTS (SELECT 1 FROM terpItemsAdditionalRelations JOIN twofIdentifiers ON ItemAdditionalRelation_Related_Item_ID = Identifier_ID WHERE ItemAdditionalRelation_Item_ID = Activity_ID)";

        public NavigationItemController(BusinessItem item, NavigationItemInfo info,
            Func<IInteractive, long, IEnumerable<PopupMenuItemInfo>> getPopupMenuItemsFunc,
            NavigationControlInfo navigationControlInfo)
        {
            this.item = item;
            this.info = info;
            this.getPopupMenuItemsFunc = getPopupMenuItemsFunc;
            this.view = new BW2NavigationItemView();
            this.countFolderSqlFuncs = new Dictionary<long, Func<string>>
            {
                { Nortavex.Business.Constants.Activities.Objects.EmailInbox.Id, this.GetFolderCountSql},
                { Nortavex.Business.Constants.Activities.Objects.TeamEmailInbox.Id, this.GetFolderCountSql},
            };
            this.navigationControlInfo = navigationControlInfo;
        }

        public async Task<INavigationItemView> GetView()
        {
            // The view info carries this controller, so the view can call back into the folder,
            // layout and splitter methods.
            this.view.Init(await GetInfo());

            // Only items that manage their own folders receive the navigation control info.
            var folderController = this.item as INavigationItemFoldersController;
            if (folderController != null)
            {
                folderController.SetNavModel(navigationControlInfo);
            }

            return this.view;
        }


        public async Task SetFolderViewForShow(IInteractive interactive, NavigationItemFolderInfo folder)
        {
            // A closed item is left untouched, and no runtime properties are created for it.
            if (this.item.IsClosed)
            {
                return;
            }

            // The two runtime properties are created on first use as integers with default 0, so
            // the indexer lookups below find them.
            if (!this.item.Properties.Exists("Runtime_Selected_View_ID"))
            {
                this.item.Properties.Add("Runtime_Selected_View_ID", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, PropertyInfo.ContentType.ctNormal, 0);
            }

            if (!this.item.Properties.Exists("Runtime_View_GridFilterId"))
            {
                this.item.Properties.Add("Runtime_View_GridFilterId", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, PropertyInfo.ContentType.ctNormal, 0);
            }

            var selectedViewIdProperty = this.item.Properties["Runtime_Selected_View_ID"];
            selectedViewIdProperty.Value = folder.Id;

            var viewGridFilterProperty = this.item.Properties["Runtime_View_GridFilterId"];
            viewGridFilterProperty.Value = folder.GridFilterId;

            // Items that filter their own folders are told the selected folder id as well.
            if (this.item is INavigationItemFoldersController)
            {
                (this.item as INavigationItemFoldersController).SetFolderFilter(folder.Id);
            }

            // For the email inbox, the exclusion condition is removed from the view's where SQL so
            // that messages related to an identifier are not filtered out of the grid.
            if (this.item.BusinessObject.ID == Nortavex.Business.Constants.Activities.Objects.EmailInbox.Id)
            {
                var sql = this.view.GetWhereSql();
                this.view.SetWhereSql(sql.Replace(excludeFolderSqlCondition, "0 = 0"));
            }


            // Keeps the async signature; all work above runs synchronously.
            await Task.CompletedTask;
        }

        public MenuActionsCustomizationLayout LoadLayout()
        {
            var userSettings = this.item.UserSettings;
            // Returns null when no layout was ever saved; a read failure instead passes an empty
            // string to the XML deserializer.
            if (!userSettings.KeyExists(MenuActionsLayoutKey))
            {
                return null;
            }

            string data;
            try
            {
                data = userSettings.GetString(MenuActionsLayoutKey);
            }
            catch
            {
                data = string.Empty;
            }

            return XmlSerializationExtensions.Deserialize<MenuActionsCustomizationLayout>(data);
        }

        public void SaveLayout(MenuActionsCustomizationLayout layout)
        {
            var userSettings = this.item.UserSettings;
            // The layout is serialized to XML and written to storage immediately.
            userSettings.SetValue(MenuActionsLayoutKey, XmlSerializationExtensions.Serialize(layout, false));
            userSettings.Write();
        }

        private async Task<BW2NavigationItemViewInfo> GetInfo()
        {
            return await Task.FromResult(new BW2NavigationItemViewInfo
            {
                Item = this.item,
                GetPopupMenuItemsFunc = this.getPopupMenuItemsFunc,
                Controller = this
            });
        }

        public async Task<NavigationItemFolderList> GetItemFolders(IInteractive interactive)
        {
            // Clears folders for a closed item; the load below also returns nothing for a closed
            // item.
            if (this.item.IsClosed)
            {
                this.SetItemFolders(null);
            }

            var list = await LoadFoldersFromDatabase(interactive);
            this.SetItemFolders(new NavigationItemFolderList(list));
            // Returns the shared folderItems instance, so callers see later changes made to it,
            // such as caption updates.
            return this.folderItems;
        }

        public NavigationItemFolderList SetItemFolders(IEnumerable<NavigationItemFolderInfo> list)
        {
            // Existing folders are dropped before the new list is added, so the shared list always
            // holds only the latest load.
            this.folders = null;
            this.folderItems.Clear();
            if (list == null || this.item.IsClosed)
            {
                // On null input or a closed item this returns a new empty list rather than the
                // cleared field.
                return new NavigationItemFolderList();
            }

            this.folderItems.AddRange(list);
            this.InitCountManagerForFolders();
            return this.folderItems;
        }

        private IEnumerable<string> GetFolderBusinessObjectGuids()
        {
            // An empty view business object guid yields no folders at all.
            var viewBusinessObjectGuid = this.view.GetBusinessObjectGuid();

            if (viewBusinessObjectGuid.IsEmpty())
            {
                return Enumerable.Empty<string>();
            }

            var guids = new List<string>();
            // A guid naming a business object group is expanded into its members; any other guid
            // is used as is.
            if (item.Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(viewBusinessObjectGuid))
            {
                var groupInfo = item.Portal.ConfigurationInfo.BusinessObjectGroupInfos[viewBusinessObjectGuid];
                guids.AddRange(groupInfo.Members().Select(info => info.GUID));
            }
            else
            {
                guids.Add(viewBusinessObjectGuid);
            }

            // Keeps only guids whose business object the current user may read; for example, a
            // group of three members where two are readable yields two guids.
            return guids.Where(guid =>
                {
                    var businessObjectInfo = item.Portal.ConfigurationInfo.BusinessObjectInfos[guid];
                    return item.Portal.User.HasPermissionStatic(businessObjectInfo.SecurityGroupGUID,
                        ItemPermission.Read, null, 0, null);
                })
                .ToList();
        }

        private async Task<IEnumerable<NavigationItemFolderInfo>> LoadFoldersFromDatabase(IInteractive interactive)
        {
            if (this.item == null || this.item.IsClosed || this.item.Portal == null)
            {
                return Enumerable.Empty<NavigationItemFolderInfo>();
            }

            IEnumerable<string> guids;
            var folderController = this.item as INavigationItemFoldersController;
            if (folderController != null)
            {
                guids = folderController.GetBusinessGuids(interactive);
            }
            else
            {
                guids = this.GetFolderBusinessObjectGuids();
            }

            // Without any readable business object guid, there are no folders to query.
            if (guids.IsEmpty())
            {
                return Enumerable.Empty<NavigationItemFolderInfo>();
            }

            // Defaults to the explorer tags filter; an item implementing IItemFolders may override
            // it with a non-zero id.
            var filterId = this.GetFolderFilterId();

            // A null limit means the item set no cap; an explicit 0 means the item shows no
            // folders.
            uint? maxFolders = null;
            var itemFolders = this.item as IItemFolders;
            if (itemFolders != null)
            {
                maxFolders = itemFolders.GetMaxFolders();
                var itemFolderFilterId = itemFolders.GetFolderFilterId();
                if (itemFolderFilterId != 0)
                {
                    filterId = itemFolderFilterId;
                }
            }

            if (maxFolders.HasValue && maxFolders.Value == 0)
            {
                return Enumerable.Empty<NavigationItemFolderInfo>();
            }

            var tagFolders = await ContainerFactory
                .GetItem<ITagFolderStructureProvider>()
                .GetTagFolderStructure(guids, this.info.BusinessObjectId, maxFolders);
            // The item is checked again after the await, because it may have been closed while the
            // folder structure was loading.
            if (this.item == null || this.item.IsClosed || this.item.Portal == null)
            {
                return Enumerable.Empty<NavigationItemFolderInfo>();
            }

            return tagFolders
                .Select(tag =>
                {
                    var imageName = string.Empty;
                    // Tags of the shared Tag business object get the "AdmIdentifier" image; tags
                    // of any other business object get "admidentifiermy".
                    if (tag.BusinessObjectId == Nortavex.Business.Constants.Common.Objects.Tag.Id)
                    {
                        imageName = "AdmIdentifier";
                    }
                    else
                    {
                        imageName = "admidentifiermy";
                    }

                    return new NavigationItemFolderInfo
                    {
                        Id = tag.Id,
                        BusinessObjectId = tag.BusinessObjectId,
                        ParentId = tag.ParentId == 0 ? this.item.BusinessObject.ID : tag.ParentId,
                        Image = this.item.Portal.Images.GetImage(imageName, new Size(16, 16), MatchingRule.Exact),
                        Text = item.Portal.Cache.GetItemTextShort(tag.Id),
                        GridFilterId = filterId
                    };
                })
                .ToList();
        }

        private void InitCountManagerForFolders()
        {
            // No folders, or an item type without a count SQL function, means counts are not
            // tracked.
            if (this.folderItems.IsEmpty())
            {
                return;
            }

            Func<string> countFolderSqlFunc;
            if (!this.countFolderSqlFuncs.TryGetValue(this.item.BusinessObject.ID, out countFolderSqlFunc))
            {
                return;
            }

            this.folders = this.folderItems.ToDictionary(i => i.Id);
            // The count manager is created, initialized and subscribed once per controller; later
            // folder loads only register new tag ids with it.
            if (this.countManager == null)
            {
                this.countManager = ContainerFactory.GetItem<IBusinessItemCountManager>();
                this.countManager.Init();
                this.countManager.OnTagFolderCountChanged += this.CountChanged;
            }

            var tagIds = new List<long>(this.folders.Keys);
            var infoFactory = new BusinessItemCountInfoFactory(this.item.Portal);
            // The count SQL is generated now, once per registration, and counts are tied to the
            // Email business object.
            this.countManager.AddTagFolders(tagIds,
                infoFactory.GetByNavigationItem(countFolderSqlFunc(), this.item.BusinessObject.ID,
                    Nortavex.Business.Constants.Activities.Objects.Email.Id), tagFoldersCountLimit);

            // Counts are cleared when the item closes; see OnItemClosed.
            this.item.Closed += OnItemClosed;
        }

        public void SaveFolderSplitterPosition(IInteractive interactive, int? value)
        {
            var userSettings = this.item.UserSettings;
            // A null value removes the stored position; in both cases the settings are written
            // immediately.
            if (!value.HasValue)
            {
                if (userSettings.KeyExists(FolderSplitterPositionKey))
                {
                    userSettings.RemoveValue(FolderSplitterPositionKey);
                }
            } else
            {
                userSettings.SetValue(FolderSplitterPositionKey, value.Value);
            }
            userSettings.Write();
        }

        public int? LoadFolderSplitterPosition(IInteractive interactive)
        {
            var userSettings = this.item.UserSettings;
            var position = userSettings.GetInteger(FolderSplitterPositionKey);
            // A stored 0 is reported as null, so a saved position of 0 cannot be told apart from
            // no saved position.
            if (position == 0)
            {
                return null;
            }

            return position;
        }

        private void OnItemClosed(BusinessItem sender)
        {
            // Unsubscribes itself, so the handler runs once per subscription.
            this.item.Closed -= this.OnItemClosed;
            this.countManager?.ClearTagFolderCount();
        }

        private string GetFolderCountSql()
        {
            // Starts from the item's count SQL with macros replaced and the identifier exclusion
            // removed, so related activities are included in the counts.
            var sql = item.ReplaceSQL(info.CountSql).Replace(excludeFolderSqlCondition, "0 = 0");
            // Builds the identifier condition for the Email business object with the id field set
            // to Dimension_ID, so it can filter tag dimensions.
            var emailIdSqlWhere = BusinessSuiteBase.GetIdentifierSqlWhere(identifierBoGuid: null,
                    itemUniqueIds: null,
                    boGuid: Nortavex.Business.Constants.Activities.Objects.Email.Guid)
                .Replace("[{IDFIELD}]", "Dimension_ID");

            // Selects shared Tag dimensions, plus PersonalTag dimensions whose Custom1 item is the
            // current user, limited by the email identifier condition.
            var tagSql = $@"
SELECT Dimension_ID 
FROM terpDimensions 
WHERE 
    (Dimension_BOID={Nortavex.Business.Constants.Common.Objects.Tag.Id} OR 
    (Dimension_BOID={Nortavex.Business.Constants.Common.Objects.PersonalTag.Id} AND 
    Dimension_Custom1_Item_ID={item.Portal.User.ID})) AND 
    ({emailIdSqlWhere})";

            // Yields up to tagFoldersCountLimit rows of activity id and tag id. Each activity from
            // the count query is joined through its additional relations to an expanded-structure
            // child, and the row is reported under each parent tag found there.
            sql = $@"
SELECT TOP {tagFoldersCountLimit}
    Activity_ID, 
    ExpandedStructure_Parent_Item_ID As Tag_ID
FROM tbw2ExpandedStructures (NOLOCK) 
INNER JOIN terpItemsAdditionalRelations (NOLOCK)  ON ItemAdditionalRelation_Related_Item_ID=ExpandedStructure_Child_Item_ID 
INNER JOIN (
    {RemoveTopCondition(sql)}
    ) a ON ItemAdditionalRelation_Item_ID=Activity_ID
WHERE 
    ExpandedStructure_Parent_Item_ID IN ({tagSql})";

            // Macros are replaced a second time on the assembled query, with the extra true
            // argument.
            return item.ReplaceSQL(sql, true);
        }

        private string RemoveTopCondition(string sql)
        {
            //Получить sql без условия на TOP записей, в процессе которое будут воссозданы пробелы между блоками 
            var result = new StringBuilder();
            // Only spaces separate tokens, so a TOP attached to a tab or newline is not matched,
            // and runs of spaces collapse to one.
            var blocks = sql.Trim().Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);

            var topSql = false;
            for (int i = 0; i < blocks.Length; i++)
            {
                if (topSql)
                {
                    topSql = false;
                    continue;
                }

                // Any standalone TOP token is dropped together with the token after it, including
                // a TOP inside subqueries. For example, "SELECT TOP 100 Activity_ID FROM a"
                // becomes "SELECT Activity_ID FROM a " with a trailing space.
                if ("TOP".Equals(blocks[i], StringComparison.InvariantCultureIgnoreCase))
                {
                    topSql = true;
                    continue;
                }

                result.Append(blocks[i]).Append(" ");
            }

            return result.ToString();
        }

        private void CountChanged(object sender, CountChangedEventArgs e)
        {
            // The count manager passes the tag id as the boxed sender.
            var tagId = (long)sender;
            var count = e.Count;
            if (this.item.IsClosed)
            {
                return;
            }

            // Returns when no folder dictionary is in place for this item.
            if (this.folders.IsEmpty())
            {
                return;
            }

            NavigationItemFolderInfo folderInfo;
            // Counts for tags not shown by this item are ignored.
            if (!this.folders.TryGetValue(tagId, out folderInfo))
            {
                return;
            }

            // The caption is always rebuilt from the cached short text, so an earlier count suffix
            // is never doubled.
            var text = this.item.Portal.Cache.GetItemTextShort(folderInfo.Id);

            // A count of 0 shows the bare name, int.MaxValue shows "(?)", and counts up to 100
            // show the number. Larger counts show "100+"; for example, 250 gives "Name
            // <b>(100+)</b>".
            if (count != 0)
            {
                if (count == int.MaxValue)
                {
                    text += " <b>(?)</b>";
                }
                else
                {
                    text = count <= 100
                        ? $"{text} <b>({count})</b>"
                        : $"{text} <b>({100}+)</b>";
                }
            }

            // An unchanged caption skips the update, avoiding needless list change notifications.
            if (string.Equals(folderInfo.Text, text))
            {
                return;
            }

            this.folderItems.ChangeText(folderInfo, text);
        }

        private long GetFolderFilterId()
        {
            // Default grid filter for folders; LoadFoldersFromDatabase may replace it with the
            // item's own filter id.
            return Nortavex.Business.Constants.Common.Filters.ExplorerTagsFilter.Id;
        }

        public void Dispose()
        {
            // The handler is detached before the manager reference is dropped, so later count
            // events no longer reach this controller.
            if (this.countManager != null)
            {
                this.countManager.OnTagFolderCountChanged -= this.CountChanged;
                this.countManager = null;
            }
            this.view?.Dispose();
            // Disposing the controller also closes the business item it wraps.
            this.item?.Close();
        }
    }
}
