/*
 * Shows documents in a Windows-Explorer-style grid, with a folder breadcrumb above it, inside a
 * host control that supplies the menu, the toolbar and the SQL filter. Init wires up the host,
 * builds the toolbar and ribbon menu, and applies the saved view style. The Load handler then
 * subscribes to folder and refresh events and fills the grid through LoadData. Every fetch goes
 * through the controller in info and passes the search text, the host filter and the lazily
 * refreshed folder lists. Scrolling to the end appends rows, while the autoupdate controller
 * patches single rows in place. The selected item, set by focus changes and double clicks, decides
 * which object actions GetMenus and the right-click menu offer.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using DevExpress.XtraEditors;
using DevExpress.XtraEditors.Behaviors;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Base;
using DevExpress.XtraGrid.Views.WinExplorer;
using Microsoft.VisualBasic;
using Nortavex.BW2Client.Extensions;
using Nortavex.BW2Client.Extensions.Grid;
using Nortavex.BW2Client.Extensions.MenuActions;
using Nortavex.Controls.Explorer;
using Nortavex.Controls.MenuActions.MenuItem;
using Nortavex.ObjectModel;
using MenuItem = OblaTec.BW2Browser.Tools.MenuItem;
using ToolBar = OblaTec.BW2Browser.Controls.ToolBar;

namespace Nortavex.Controls.CRM.Documents
{
    /// <summary>
    /// Acts as the view, the menu provider and the menu processor for the host control in a single
    /// class.
    /// </summary>
    public class DocumentExplorerView : UserControl, IDocumentExplorerView, IMenuProvider, IMenuProcessor
    {
        #region private states

        /// <summary>
        /// Caption for the ribbon group of the six style items. It is read when AddNewMenuItem
        /// builds their RibbonProperties strings, so a later assignment only reaches items built
        /// after that.
        /// </summary>
        private string StylesRibbonGroupText = "Styles";
        private IBrowseable _defaultBusinessObjectInfo;
        private MenuItem refreshMenuItem;
        private MenuItem searchTextControl;
        private IItemAutoupdateController autoupdateController;
        /// <summary>
        /// Item last focused or double-clicked. A search or a breadcrumb reset sets it to null, and
        /// then GetMenus leaves out ObjectActions.
        /// </summary>
        private DocumentItemInfo selectedItem;
        /// <summary>
        /// Search text passed to every GetViewData call; it is taken from the SearchText input.
        /// </summary>
        private string currentFilterText = string.Empty;
        /// <summary>
        /// Column read from each autoupdate DataRow to find the DocumentItemInfo it belongs to.
        /// </summary>
        private string rowKeyFieldName = "Document_ID";
        private DocumentExplorerViewInfo info;
        private IInteractiveContext context;
        private AnyWindowsFilterableControl hostControl;
        private NavigationControlInfo navigationControlInfo;
        /// <summary>
        /// When true, the next read of NavigationItemFolderList or RootFoldersList reloads both
        /// lists from the breadcrumb provider.
        /// </summary>
        private bool foldersDsUpdated;
        private FolderNavigationBreadLineProvider folderBreadNavigationProvider;
        private NavigationItemFolderList navigationItemFolderList;
        private DocumentExplorerUserSettingsInfo documentExplorerSettings;
        private IEnumerable<NavigationItemFolderInfo> rootFoldersList;
        /// <summary>
        /// Direction whose scroll bar ScrollObject_ValueChanged is attached to; it decides which
        /// end-of-range test applies.
        /// </summary>
        private ScrollDirection currentScrollDirectionProcessing;

        private enum ScrollDirection
        {
            Vertical,
            Horizontal
        }
        #endregion

        #region private methods

        /// <summary>
        /// Builds the whole host menu: the "new" entry or entries, then DocumentWizard, DeleteItem
        /// and the six view-style checkboxes. It returns the single new item, a DropDownNew button
        /// when there are several, or null when AddNewMenuItems gives none. ConfigureToolbar
        /// ignores the result and relies on the items added to menuItem.
        /// </summary>
        private MenuItem AddNewMenuItem(MenuItem menuItem)
        {
            var newMenuItems = AddNewMenuItems(menuItem, "DocumentExplorerMenu");
            MenuItem newMenuItem = null;

            if (newMenuItems != null && newMenuItems.Any())
            {
                if (newMenuItems.Count() == 1)
                {
                    newMenuItem = newMenuItems.First();
                }
                else
                {
                    // With several creatable types, an existing item keyed by the selected item's
                    // id becomes the dropdown's default. Without a match, or with no selection
                    // (the key then ends in an empty id), the first entry is the default.
                    var dropDown = menuItem.FindMenuItem($"DocumentExplorerMenu{selectedItem?.ItemId.Id}");
                    if (dropDown == null)
                        newMenuItem = menuItem.AddDropDownButton("DropDownNew", newMenuItems, string.Empty, newMenuItems.First(), string.Empty);
                    else
                    {
                        newMenuItem = menuItem.AddDropDownButton("DropDownNew", newMenuItems, string.Empty, dropDown, string.Empty);
                    }
                }
            }

            var docWizard = menuItem.Add("DocumentWizard", "DocumentWizard", "documentwizard",
                "DocumentWizard");

            docWizard["RibbonProperties"] = "group=New;groupText=New";
            
            // The controller call runs inside ExecuteAsInteractiveAsync, which passes it the
            // interactive object it works with.
            docWizard.OnClick += async (s, e) =>
            {

                await context.ExecuteAsInteractiveAsync(async i => { await info.documentExplorerViewController.ShowDocumentWizard(i); });
            };

            // DeleteItem is created on every build, but it appears in GetMenus only when an item
            // is selected and the controller allows it.
            var deleteItem = menuItem.Add("DeleteItem", "GridDeleteItem", "Delete", "TTTGridDeleteItem");
            deleteItem["RibbonProperties"] = "group=Delete;groupText=Delete";
            deleteItem.OnClick += async (s, e) =>
            {
                await context.ExecuteAsInteractiveAsync(async i => { await info.documentExplorerViewController.DeleteItem(i); });
            };

            var smallMenuItem = menuItem.Add("Small", OblaTec.BW2Browser.Tools.CheckBoxMenuItem.CheckBoxStyle.CheckBox, false,
                "Style_Small", "Style_Small", "Small");
            smallMenuItem["RibbonProperties"] = $"group=styleMode;groupText={StylesRibbonGroupText}";
            // Each checkbox starts checked only when it matches the saved style, so one of the six
            // is checked whenever the saved style is one of these values.
            smallMenuItem.Checked = documentExplorerSettings.ViewStyle == WinExplorerViewStylesEnum.Small;
            // ChangeViewStyle applies the style to the grid and persists it through the
            // controller.
            smallMenuItem.OnClick += (s, e) =>
            {
                ChangeViewStyle(WinExplorerViewStylesEnum.Small);
            };

            var mediumMenuItem = menuItem.Add("Medium", OblaTec.BW2Browser.Tools.CheckBoxMenuItem.CheckBoxStyle.CheckBox, false,
                "Style_Regular", "Style_Regular", "Medium");
            mediumMenuItem["RibbonProperties"] = $"group=styleMode;groupText={StylesRibbonGroupText}";
            mediumMenuItem.Checked = documentExplorerSettings.ViewStyle == WinExplorerViewStylesEnum.Medium;
            mediumMenuItem.OnClick += (s, e) =>
            {
                ChangeViewStyle(WinExplorerViewStylesEnum.Medium);
            };

            var largeMenuItem = menuItem.Add("Large", OblaTec.BW2Browser.Tools.CheckBoxMenuItem.CheckBoxStyle.CheckBox, false,
                "Style_Large", "Style_Large", "Large");
            largeMenuItem["RibbonProperties"] = $"group=styleMode;groupText={StylesRibbonGroupText}";
            largeMenuItem.Checked = documentExplorerSettings.ViewStyle == WinExplorerViewStylesEnum.Large;
            largeMenuItem.OnClick += (s, e) =>
            {
                ChangeViewStyle(WinExplorerViewStylesEnum.Large);
            };

            var extraLargeMenuItem = menuItem.Add("ExtraLarge", OblaTec.BW2Browser.Tools.CheckBoxMenuItem.CheckBoxStyle.CheckBox, false,
                "Style_ExtraLarge", "Style_ExtraLarge", "ExtraLarge");
            extraLargeMenuItem["RibbonProperties"] = $"group=styleMode;groupText={StylesRibbonGroupText}";
            extraLargeMenuItem.Checked = documentExplorerSettings.ViewStyle == WinExplorerViewStylesEnum.ExtraLarge;
            extraLargeMenuItem.OnClick += (s, e) =>
            {
                ChangeViewStyle(WinExplorerViewStylesEnum.ExtraLarge);
            };

            var listMenuItem = menuItem.Add("List", OblaTec.BW2Browser.Tools.CheckBoxMenuItem.CheckBoxStyle.CheckBox, false,
                "Style_List", "Style_List", "List");
            listMenuItem["RibbonProperties"] = $"group=styleMode;groupText={StylesRibbonGroupText}";
            listMenuItem.Checked = documentExplorerSettings.ViewStyle == WinExplorerViewStylesEnum.List;
            listMenuItem.OnClick += (s, e) =>
            {
                ChangeViewStyle(WinExplorerViewStylesEnum.List);
            };

            var tilesMenuItem = menuItem.Add("Tiles", OblaTec.BW2Browser.Tools.CheckBoxMenuItem.CheckBoxStyle.CheckBox, false,
                "Style_Tiles", "Style_Tiles", "Tiles");
            tilesMenuItem["RibbonProperties"] = $"group=styleMode;groupText={StylesRibbonGroupText}";
            tilesMenuItem.Checked = documentExplorerSettings.ViewStyle == WinExplorerViewStylesEnum.Tiles;
            tilesMenuItem.OnClick += (s, e) =>
            {
                ChangeViewStyle(WinExplorerViewStylesEnum.Tiles);
            };
            
            return newMenuItem;
        }

        /// <summary>
        /// Returns the menu items for creating new objects. A single business object yields one
        /// "NewItem" entry, which is added once and then reused. A group yields one entry for each
        /// member type the user may add. Any other browseable, or a single type the user may not
        /// add, yields null.
        /// </summary>
        private MenuItem[] AddNewMenuItems(MenuItem menuItem, string key)
        {
            var bo = GetBOInfo();

            if (bo is BusinessObjectInfo businessObjectInfo)
            {
                var checkResult = false;
                // checkResult is read on the very next line, so this relies on
                // ExecuteAsInteractive running the lambda before it returns.
                context.ExecuteAsInteractive(i => { checkResult = info.documentExplorerViewController.UserHasPermission(i, businessObjectInfo.SecurityGroupGUID, ItemPermission.Add, businessObjectInfo); });
                if (checkResult)
                {
                    if (!menuItem.get_KeyExists("NewItem"))
                    {
                        menuItem.Add("NewItem", businessObjectInfo.CurrentCaption, businessObjectInfo.PictureKey, businessObjectInfo.CurrentCaption);
                    }
                    return new[] { menuItem.get_Item("NewItem") };
                }
            }
            else if (bo is BusinessObjectGroupInfo)
            {
                // InternalItems is a scratch parent that is rebuilt on every call, so entries from
                // an earlier call do not remain.
                if (menuItem.get_KeyExists("InternalItems"))
                {
                    menuItem.get_Item("InternalItems").Remove();
                }
                var temporaryMenu = menuItem.Add("InternalItems", string.Empty);
                // MembersGUID is a comma-separated list. For "A,B" and key "DocumentExplorerMenu",
                // the children get the keys "DocumentExplorerMenuA" and "DocumentExplorerMenuB".
                foreach (var tmpKey in Strings.Split(((BusinessObjectGroupInfo)DefaultBusinessObjectInfo).MembersGUID, ",", -1, CompareMethod.Binary))
                {
                    BusinessObjectInfo boi = null;
                    context.ExecuteAsInteractive(interactive =>
                    {
                        boi = info.documentExplorerViewController.GetBusinessObjectInfo(interactive, tmpKey);
                    });
                    var checkResult = false;

                    context.ExecuteAsInteractive(k =>
                    {
                        checkResult = info.documentExplorerViewController.UserHasPermission(k, boi.SecurityGroupGUID, ItemPermission.Add, boi);
                    });
                    if (checkResult)
                    {
                        var pKey = boi.PictureKey;
                        // A blank or whitespace-only picture key falls back to the "new" picture.
                        if (string.IsNullOrEmpty(pKey.Trim()))
                        {
                            pKey = "new";
                        }

                        if (!menuItem.get_KeyExists(key + tmpKey))
                        {
                            temporaryMenu.Add(key + tmpKey, boi.CurrentCaption, pKey, boi.CurrentCaption);
                        }
                    }
                }
                var getChildrems = temporaryMenu.GetChildren();
                // GetUpperBound(0) >= 1 means two or more children; fewer need no sorting. The
                // array may be empty, which AddNewMenuItem treats the same as null.
                if (getChildrems.GetUpperBound(0) >= 1)
                {
                    Array.Sort(getChildrems, new MenuItemCompareByName());
                }
                return getChildrems;
            }
            return null;
        }

        /// <summary>
        /// Rebuilds the host menu from scratch. Any exception is logged to the portal trace and not
        /// rethrown, so the menu may be left partly built or empty.
        /// </summary>
        private void ConfigureToolbar()
        {
            try
            {
                var menuItem = hostControl.MenuItem;

                menuItem.Clear();
                AddNewMenuItem(menuItem);
            }
            catch (Exception ex)
            {
                hostControl.Container.ControlDataProvider.Portal.Trace.Log(ex, this);
            }
        }
        #endregion

        #region public events
        public event IMenuProvider.MenuChangedEventHandler MenuChanged;
        #endregion

        #region public methods

        public DocumentExplorerView()
        {
            
        }

        /// <summary>
        /// Returns the host menu items this view shows, in GetSupportedMenuKeys order. Keys the
        /// host menu does not hold are skipped.
        /// </summary>
        public IEnumerable<MenuItem> GetMenus()
        {
            // IsClosed is null when the container or its data provider is missing. Both that case
            // and a closed provider cancel with BW2CancelledException.
            var disposed = hostControl.Container?.ControlDataProvider?.IsClosed;
            if (disposed == null || (bool)disposed)
            {
                throw new BW2CancelledException("Item was closed");
            }

            var menuItems = new List<MenuItem>();

            // An item counts as selected only with a nonzero Id and a non-empty Guid. Its actions
            // are then loaded into ObjectActions before the keys are resolved.
            if (selectedItem != null && selectedItem.ItemId.Id != 0 && !string.IsNullOrEmpty(selectedItem.ItemId.Guid))
            {
                FillActions(selectedItem.ItemId);

                var menuKeys = GetSupportedMenuKeys();

                // Index 1 puts DeleteItem right after DocumentWizard. The cast holds because
                // GetSupportedMenuKeys returns a fresh List<string> on each call.
                if (info.documentExplorerViewController.CanMenuItemBeAdded("DeleteItem"))
                {
                    (menuKeys as List<string>).Insert(1, "DeleteItem");
                }


                menuItems.AddRange(menuKeys.Where(menuKey => hostControl.MenuItem.get_Item(menuKey) != null)
                    .Select(menuKey => hostControl.MenuItem.get_Item(menuKey)));

                return menuItems;
            }

            // Without a selection, the same keys are used minus ObjectActions, and DeleteItem is
            // not added.
            menuItems.AddRange(GetSupportedMenuKeys().Where(menuKey => hostControl.MenuItem.get_Item(menuKey) != null && menuKey != "ObjectActions")
                .Select(menuKey => hostControl.MenuItem.get_Item(menuKey)));

            return menuItems;
        }

        /// <summary>
        /// Keys in display order. A new list is built on every call, which GetMenus relies on when
        /// it inserts into it.
        /// </summary>
        public IEnumerable<string> GetSupportedMenuKeys()
        {
            var supportedKeys = new List<string>();
            supportedKeys.AddRange(new[]
            {
                "DocumentWizard",
                "Small",
                "Medium",
                "Large",
                "ExtraLarge",
                "List",
                "Tiles",
            });
            supportedKeys.Add("ObjectActions");
            return supportedKeys;
        }

        /// <summary>
        /// Null when the container has no business item.
        /// </summary>
        public string GetOwnerBusinessObjectGuid()
        {
            return hostControl.Container.BusinessItem?.BusinessObject.GUID;
        }

        private IBrowseable GetBOInfo()
        {
            return DefaultBusinessObjectInfo;
        }

        /// <summary>
        /// Returns the layout item's BrowseInfo only when the container pattern exists with
        /// ReplaceBOGUID true and the business item is a BrowseLayoutItem. In every other case it
        /// returns the stored _defaultBusinessObjectInfo.
        /// </summary>
        private IBrowseable DefaultBusinessObjectInfo
        {
            get
            {
                if ((hostControl.Container.Pattern == null)
                    || ((hostControl.Container.Pattern != null) && (hostControl.Container.Pattern.ReplaceBOGUID == false)))
                {
                    return _defaultBusinessObjectInfo;
                }

                var sender = hostControl.Container.BusinessItem as BrowseLayoutItem;
                if (sender != null)
                {
                    return sender.BrowseInfo;
                }

                return _defaultBusinessObjectInfo;
            }
        }

        /// <summary>
        /// Only the first page is changed; GetIndexOfKey supplies both the source and the target
        /// position.
        /// </summary>
        public void MenuPagesPostProcessing(ICollection<MenuActionsPageInfo> menuActionsPages)
        {
            //for document explorer move menu styleMode to position "reportsmenu" in Groups

            var menuActionsPageInfo = menuActionsPages.FirstOrDefault();

            menuActionsPageInfo.Groups.MoveItem(menuActionsPageInfo.Groups.GetIndexOfKey("styleMode"), menuActionsPageInfo.Groups.GetIndexOfKey("reportsmenu"));
        }

        #endregion

        #region properties
        public ToolBar ToolBar { get; private set; }
        
        /// <summary>
        /// Both folder properties share one refresh. Either one reloads both lists when its own
        /// list is missing or foldersDsUpdated is set. The refresh clears the flag, so the other
        /// property then returns the list just stored.
        /// </summary>
        private NavigationItemFolderList NavigationItemFolderList
        {
            get
            {
                if (navigationItemFolderList == null || foldersDsUpdated)
                {
                    RefreshFoldersInfo();
                }
                return navigationItemFolderList;
            }
        }

        private IEnumerable<NavigationItemFolderInfo> RootFoldersList
        {
            get
            {
                if (rootFoldersList == null || foldersDsUpdated)
                {
                    RefreshFoldersInfo();
                }
                return rootFoldersList;
            }
        }

        #endregion

        #region private events handlers

        /// <summary>
        /// Fetches the flat folder list and the root folders from the breadcrumb provider and marks
        /// them as current.
        /// </summary>
        private void RefreshFoldersInfo()
        {
            navigationItemFolderList = folderBreadNavigationProvider.GetNavigationItemFolderList();
            rootFoldersList = folderBreadNavigationProvider.GetNavigationRootFolders();
            foldersDsUpdated = false;
        }

        #endregion

        /// <summary>
        /// Must run before the control loads, and the order of its steps matters. context and
        /// documentExplorerSettings are set before ConfigureToolbar uses them. InitializeComponent
        /// creates the grid and breadcrumb before SetViewStyle and the provider touch them.
        /// InitTooBar creates refreshMenuItem, which LoadData later disables and re-enables.
        /// </summary>
        public void Init(DocumentExplorerViewInfo info, NavigationControlInfo navigationControlInfo)
        {
            this.info = info;
            documentExplorerSettings = this.info.DocumentExplorerSettings;
            this.hostControl = info.hostControl;
            this.hostControl.Name = "DocumentExplorerViewControl";
            this.hostControl.SelectedFilterChanged += HostControl_SelectedFilterChanged;
            this.hostControl.MenuItemClickInternal += HostControl_MenuItemClickInternal;
            this.hostControl.SetControl(this);

            
            // Folder and refresh events are subscribed in the Load handler and unsubscribed in the
            // Disposed handler.
            Load += DocumentExplorerView_Load;

            this.Name = info.ControlName;

            context = ContainerFactory.GetItem<IInteractiveContext>();

            InitializeComponent();
            InitTooBar();
            ConfigureToolbar();
            this.navigationControlInfo = navigationControlInfo;
            Disposed += DocumentExplorerView_Disposed;

            folderBreadNavigationProvider = new FolderNavigationBreadLineProvider();
            folderBreadNavigationProvider.Init(breadCrumbEdit1, this.info);
            folderBreadNavigationProvider.SetFolderControl(this.navigationControlInfo.GetFoldersItemControl());
            folderBreadNavigationProvider.ResetSelection += FolderBreadNavigationProvider_ResetSelection;

            SetViewStyle(documentExplorerSettings.ViewStyle);
            StylesRibbonGroupText = this.info.StylesRibbonPageText;
            // Makes the first folder-list read, which happens in LoadData, fetch from the
            // provider.
            foldersDsUpdated = true;

            // Each new data source restarts autoupdate with the ids now shown.
            DocumentExplorerControlView.DataSourceChanged += DocumentExplorerControlView_DataSourceChanged;
        }

        /// <summary>
        /// Builds a map from each shown item's Id to its source row hash and hands it to the
        /// autoupdate controller, together with the add/update and delete callbacks. Nothing
        /// happens until InitAutoupdate has supplied a controller. Ids must be unique, because
        /// Dictionary.Add throws on a repeated key.
        /// </summary>
        private void DocumentExplorerControlView_DataSourceChanged(object sender, EventArgs e)
        {
            if (autoupdateController != null)
            {
                var idDataList = new Dictionary<object, int?>();
                for (var i = 0; i < DocumentExplorerControlView.DataRowCount; i++)
                {
                    var drInst = DocumentExplorerControlView.GetRow(i) as DocumentItemInfo;
                    var id = drInst.ItemId.Id;
                    var hash = drInst.SourceDataRowHashCode;
                    idDataList.Add(id, hash);
                }
                autoupdateController.StartAsync(idDataList, AddOrUpdateDataRow, DeleteDataRow);
            }
        }

        /// <summary>
        /// Moves the end-of-scroll handler to the bar that matters: the vertical bar for most
        /// styles and the horizontal bar for List. Removing a handler that is not attached does
        /// nothing in C#, so the -= lines have no effect on the first call.
        /// </summary>
        private void SetScrollProcessing(ScrollDirection scrollDirection)
        {
            currentScrollDirectionProcessing = scrollDirection;

            // The grid's built-in scroll bars are found among its child controls, so this must run
            // after InitializeComponent.
            var hsbVisible = documentExplorerGridControl.Controls.OfType<DevExpress.XtraGrid.Scrolling.HCrkScrollBar>().FirstOrDefault();
            var hsbVisible2 = documentExplorerGridControl.Controls.OfType<DevExpress.XtraGrid.Scrolling.VCrkScrollBar>().FirstOrDefault();
            switch (scrollDirection)
            {
                case ScrollDirection.Vertical:
                    hsbVisible.ValueChanged -= ScrollObject_ValueChanged;
                    hsbVisible2.ValueChanged += ScrollObject_ValueChanged;
                    break;
                case ScrollDirection.Horizontal:
                    hsbVisible.ValueChanged += ScrollObject_ValueChanged;
                    hsbVisible2.ValueChanged -= ScrollObject_ValueChanged;
                    break;
                default:
                    hsbVisible.ValueChanged -= ScrollObject_ValueChanged;
                    hsbVisible2.ValueChanged += ScrollObject_ValueChanged;
                    break;
            }
        }

        /// <summary>
        /// Appends the next batch of rows when the watched scroll bar reaches its end.
        /// </summary>
        private async void ScrollObject_ValueChanged(object sender, EventArgs e)
        {
            var scroll = sender as DevExpress.XtraEditors.ScrollBarBase;

            var isCornerDistance = false;
            if (currentScrollDirectionProcessing == ScrollDirection.Vertical)
            {
                // Vertical end test: for a Maximum of 1000 and a scroll-bar client height of 300,
                // the handler fires at Value 700.
                if (scroll.Value == scroll.Maximum - scroll.ClientSize.Height)
                {
                    isCornerDistance = true;
                }
            }
            else
            {
                // Horizontal mode, used by the List style, fires when the thumb reaches its
                // rightmost position, that is Maximum minus LargeChange plus one.
                if (scroll.Value == scroll.Maximum - scroll.LargeChange + 1)
                {
                    isCornerDistance = true;
                }
            }

            if (isCornerDistance)
            {
                // Autoupdate is stopped before rows are appended; MoreRows does not restart it.
                if (autoupdateController != null)
                {
                    autoupdateController.StopAsync();
                }
                await MoreRows();
            }
        }

        /// <summary>
        /// Breadcrumb reset: drops the selection and the controller's selected folder, then reloads
        /// as if the folder data had changed.
        /// </summary>
        private void FolderBreadNavigationProvider_ResetSelection(object sender, EventArgs e)
        {
            selectedItem = null;
            info.documentExplorerViewController.ClearSelectedFolder();
            NavigationControlInfo_OnFoldersDataChanged();
        }

        /// <summary>
        /// Undoes the subscriptions made in the Load handler and by the provider, and stops
        /// autoupdate if a controller was supplied.
        /// </summary>
        private void DocumentExplorerView_Disposed(object sender, EventArgs e)
        {
            navigationControlInfo.OnFoldersDataChanged -= NavigationControlInfo_OnFoldersDataChanged;
            folderBreadNavigationProvider.UnSubscribeEvents();
            folderBreadNavigationProvider.UnSubscribeFoldersEvents();
            info.RefreshDataEvent -= Info_RefreshDataEvent;
            autoupdateController?.StopAsync();
        }

        /// <summary>
        /// Clears the grid focus and marks the folder lists stale so LoadData fetches them again.
        /// It then reloads and syncs the breadcrumb with the folder control.
        /// </summary>
        private async void NavigationControlInfo_OnFoldersDataChanged()
        {
            ResetFocusedItem();

            foldersDsUpdated = true;

            await context.ExecuteAsInteractiveAsync(async i => { await LoadData(); });

            folderBreadNavigationProvider.RefreshBreadNodesFromFolderControl();
        }

        /// <summary>
        /// Applies the style to the view, stores it in the settings object and saves the settings
        /// through the controller.
        /// </summary>
        private void ChangeViewStyle(WinExplorerViewStylesEnum newStyle)
        {
            SetViewStyle(newStyle);
            documentExplorerSettings.ViewStyle = newStyle;
            info.documentExplorerViewController.SaveUserSettings(documentExplorerSettings);
        }

        /// <summary>
        /// Subscribes to folder and refresh events and loads the first data. It then builds the
        /// breadcrumb nodes before subscribing the provider's folder events and its own events.
        /// </summary>
        private async void DocumentExplorerView_Load(object sender, EventArgs e)
        {
            navigationControlInfo.OnFoldersDataChanged += NavigationControlInfo_OnFoldersDataChanged;
            info.RefreshDataEvent += Info_RefreshDataEvent;

            await context.ExecuteAsInteractiveAsync(async i => { await LoadData(); });
            folderBreadNavigationProvider.RefreshBreadNodesFromFolderControl();
            folderBreadNavigationProvider.SubscribeFoldersEvents();
            folderBreadNavigationProvider.SubscribeEvents();
        }

        private async void Info_RefreshDataEvent()
        {
            await LoadData();
        }

        /// <summary>
        /// Fetches the next rows with the same search, filter and folders as LoadData, but with
        /// false as the last argument. The rows are appended to the bound list rather than
        /// replacing it, so the DataSource instance stays the same.
        /// </summary>
        private async Task MoreRows()
        {
            await context.ExecuteAsInteractiveAsync(async i =>
            {
                var rows = await info.documentExplorerViewController.GetViewData(i, currentFilterText, hostControl.FilterSQL, NavigationItemFolderList, RootFoldersList, false);
                documentExplorerGridControl.BeginUpdate();
                try
                {
                    (documentExplorerGridControl.DataSource as List<DocumentItemInfo>).AddRange(rows);
                    documentExplorerGridControl.RefreshDataSource();
                }
                finally
                {
                    documentExplorerGridControl.EndUpdate();
                }
            });
        }

        /// <summary>
        /// Autoupdate callback for a new or changed row. The row is converted through
        /// ProcessDocumentData. An item with the same key is replaced in place; otherwise the new
        /// item is appended. Both returns sit inside try, so EndDataUpdate and RefreshData still
        /// run in every case.
        /// </summary>
        private void AddOrUpdateDataRow(DataRow dataRow)
        {
            this.SafeInvoke(c =>
            {
                context.ExecuteAsInteractive(interactive =>
                {
                    DocumentExplorerControlView.BeginDataUpdate();
                    try
                    {
                        if (DocumentExplorerControlView.GridControl.DataSource is not List<DocumentItemInfo> viewList)
                        {
                            return;
                        }
                        // rowKeyFieldName is Document_ID, and its value is converted to Int64
                        // before it is matched against ItemId.Id.
                        var dataRowKey = Convert.ToInt64(dataRow[rowKeyFieldName]);
                        var dataRows = new List<DataRow>();
                        dataRows.Add(dataRow);
                        var newRow = info.documentExplorerViewController.ProcessDocumentData(dataRows).FirstOrDefault();
                        // An item already present with the same key is replaced in place. Only
                        // keys unknown to the bound list are appended.
                        var updatedItem = viewList.Where(k => k.ItemId.Id.Equals(dataRowKey)).FirstOrDefault();
                        if (updatedItem != null)
                        {
                            viewList[viewList.IndexOf(updatedItem)] = newRow;
                            return;
                        }
                        viewList.Add(newRow);
                    }
                    finally
                    {
                        DocumentExplorerControlView.EndDataUpdate();
                        DocumentExplorerControlView.RefreshData();
                    }
                });
            }, true);
        }

        /// <summary>
        /// Autoupdate callback for a removed row: every item with that Id is removed. With no match
        /// the list is unchanged, but the view is still refreshed.
        /// </summary>
        private void DeleteDataRow(object dataRowKey)
        {
            this.SafeInvoke(c =>
            {
                context.ExecuteAsInteractive(interactive =>
                {
                    DocumentExplorerControlView.BeginDataUpdate();
                    try
                    {
                        if (DocumentExplorerControlView.GridControl.DataSource is not List<DocumentItemInfo> viewList)
                        {
                            return;
                        }
                        viewList.RemoveAll(p => p.ItemId.Id.Equals(dataRowKey));
                    }
                    finally
                    {
                        DocumentExplorerControlView.EndDataUpdate();
                        DocumentExplorerControlView.RefreshData();
                    }
                });
            }, true);
        }

        /// <summary>
        /// Replaces the grid data with a fresh first fetch. The Refresh button is disabled while
        /// the fetch runs and enabled again after SetDataSource.
        /// </summary>
        private async Task LoadData()
        {
            refreshMenuItem.Enabled = false;

            await context.ExecuteAsInteractiveAsync(async i =>
            {
                SetDataSource(await info.documentExplorerViewController.GetViewData(i, currentFilterText, hostControl.FilterSQL, NavigationItemFolderList,
                    RootFoldersList, true));
            });

            refreshMenuItem.Enabled = true;
        }

        /// <summary>
        /// Only stores the controller. It is first used at the next DataSourceChanged and on
        /// disposal.
        /// </summary>
        public void InitAutoupdate(IItemAutoupdateController autoupdateController)
        {
            this.autoupdateController = autoupdateController;
        }

        /// <summary>
        /// A new host filter changes hostControl.FilterSQL, so the data is reloaded with it.
        /// </summary>
        private async void HostControl_SelectedFilterChanged()
        {
            await LoadData();
        }

        /// <summary>
        /// Runs an object action when the clicked item's FullKey has ObjectActions as its second
        /// dot-separated segment, compared ignoring case. For "Menu.ObjectActions.Action1" the
        /// split gives three parts, and sender.Key is passed with the selected item's id. A FullKey
        /// with one segment has upper bound 0 and is ignored.
        /// </summary>
        private async void HostControl_MenuItemClickInternal(MenuItem sender, MouseButtons Button)
        {
            var splittedKey = Strings.Split(sender.FullKey, ".");
            if (splittedKey.GetUpperBound(0) >= 1 && string.Equals(splittedKey[1], "objectactions", StringComparison.InvariantCultureIgnoreCase))
            {
                await context.ExecuteAsInteractiveAsync(async i => { await info.documentExplorerViewController.InvokeMenuAction(i, sender.Key, selectedItem.ItemId); });
            }
        }

        /// <summary>
        /// Replacing the list between BeginUpdate and EndUpdate makes the grid repaint once instead
        /// of once per step.
        /// </summary>
        private void SetDataSource(List<DocumentItemInfo> ds)
        {
            documentExplorerGridControl.BeginUpdate();
            try
            {
                documentExplorerGridControl.DataSource = ds;
            }
            finally
            {
                documentExplorerGridControl.EndUpdate();
            }
        }

        /// <summary>
        /// Sets the view's focus to no row, so the next row the user focuses raises
        /// FocusedRowChanged again.
        /// </summary>
        private void ResetFocusedItem()
        {
            DocumentExplorerControlView.FocusInvalidRow();
        }

        /// <summary>
        /// Adds Refresh, the search button and a 150-wide search input to the host toolbar, each in
        /// its own cell. SBtn_OnClick reads the input back from the parent menu by its key,
        /// SearchText.
        /// </summary>
        private void InitTooBar()
        {
            ToolBar = hostControl.ToolBar;
            this.ToolBar.Resize += ToolbarOnResize;

            var ownerMenu = ToolBar.MenuItem;

            refreshMenuItem = ownerMenu.Add("Refresh", "Refresh", "refresh", string.Empty);
            refreshMenuItem.OnClick += async (s, e) => { await LoadData(); };

            var cellId = ToolBar.AddCell(false);
            ToolBar.Add(refreshMenuItem, false, cellId);

            var searchMenuItem = ownerMenu.Add("RefreshSearch", "GridRefreshSearch", "search", "GridRefreshSearch");
            searchMenuItem.OnClick += SBtn_OnClick;
            
            searchTextControl = ownerMenu.AddInput("SearchText", 150, "SearchFor", string.Empty, "TTTGridSearchText");
            searchTextControl.PropertyChanged += SearchTextControl_PropertyChanged;
            
            cellId = ToolBar.AddCell(false);
            ToolBar.Add(searchMenuItem, false, cellId);
            
            cellId = ToolBar.AddCell(false);
            ToolBar.Add(searchTextControl, false, cellId);
        }

        /// <summary>
        /// Does nothing while the toolbar is hidden; otherwise it re-applies the host's bounds and
        /// repaints the host.
        /// </summary>
        private void ToolbarOnResize(OblaTec.BW2Browser.Forms.Control sender, ref Point position, ref Size size)
        {
            if (!ToolBar.Visible)
            {
                return;
            }
            OnResizeFix();
            hostControl.InvalidateDisplay();
        }

        /// <summary>
        /// Reads the position and size and writes the same values back, so whatever the host's
        /// setters do runs again with unchanged values.
        /// </summary>
        private void OnResizeFix()
        {
            var pos = hostControl.Position;
            var sz = hostControl.Size;
            hostControl.Position = pos;
            hostControl.Size = sz;
        }

        /// <summary>
        /// Each change of the input's Text starts a new search. The filter text is taken, the
        /// selection and the selected folder are cleared, and the data is reloaded. Changes to
        /// other properties are ignored.
        /// </summary>
        private async void SearchTextControl_PropertyChanged(MenuItem sender, string PropertyName)
        {
            if (PropertyName == nameof(InputMenuItem.Text))
            {
                currentFilterText = (sender as InputMenuItem).Text;
                selectedItem = null;
                info.documentExplorerViewController.ClearSelectedFolder();
                await LoadData();
            }
        }

        /// <summary>
        /// Search button: reloads with the current input text. Unlike typing, it keeps the
        /// selection and the selected folder.
        /// </summary>
        private async void SBtn_OnClick(MenuItem sender, MouseButtons Button)
        {
            currentFilterText = (sender.Parent["SearchText"] as InputMenuItem).Text;
            await LoadData();
        }

        /// <summary>
        /// If no row is focused, or the focused row is not a DocumentItemInfo, selectedItem keeps
        /// its old value. Otherwise the controller is told, and MenuChanged lets listeners query
        /// GetMenus again.
        /// </summary>
        private void DocumenExplorerControlView_FocusedRowChanged(
            object sender,
            FocusedRowChangedEventArgs e)
        {
            var item = (sender as WinExplorerView).GetFocusedRow() as DocumentItemInfo;
            if (item != null)
            {
                selectedItem = item;
                info.documentExplorerViewController.SelectedItemChanged(item);
                MenuChanged?.Invoke(hostControl, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Replaces the ObjectActions submenu with the actions the controller returns for the item.
        /// When the controller returns null, the submenu stays empty.
        /// </summary>
        public void FillActions(ItemUniqueId item)
        {
            ClearActions();

            ActionsObjectInfo actionsObjectInfo = null;
            context.ExecuteAsInteractive(i => { actionsObjectInfo = info.documentExplorerViewController.GetActionsObjectInfo(i, item); });

            if (actionsObjectInfo != null)
            {
                AddObjectActions(actionsObjectInfo);
            }
        }

        /// <summary>
        /// GetOrAddByKey creates ObjectActions on first use, so later code can rely on the key
        /// existing.
        /// </summary>
        private void ClearActions()
        {
            var objectActions = hostControl.MenuItem.GetOrAddByKey("ObjectActions", "DocumentExplorerObjectActions");
            objectActions.Clear();
        }

        private void AddObjectActions(ActionsObjectInfo actionsObjectInfo)
        {
            if (actionsObjectInfo == null)
            {
                throw new ArgumentNullException("businessObjectInfo");
            }

            var objectActions = hostControl.MenuItem.GetOrAddByKey("ObjectActions", "DocumentExplorerObjectActions");
            info.documentExplorerViewController.AddObjectActions(actionsObjectInfo, objectActions);
        }

        /// <summary>
        /// Maps the saved enum onto the grid style; a value outside the six cases leaves the
        /// current style in place. List scrolls horizontally, and every other value scrolls
        /// vertically.
        /// </summary>
        private void SetViewStyle(WinExplorerViewStylesEnum winExplorerViewStyle)
        {
            switch (winExplorerViewStyle)
            {
                case WinExplorerViewStylesEnum.Small:
                    DocumentExplorerControlView.OptionsView.Style = DevExpress.XtraGrid.Views.WinExplorer.WinExplorerViewStyle.Small;
                    break;
                case WinExplorerViewStylesEnum.Medium:
                    DocumentExplorerControlView.OptionsView.Style = DevExpress.XtraGrid.Views.WinExplorer.WinExplorerViewStyle.Medium;
                    break;
                case WinExplorerViewStylesEnum.Large:
                    DocumentExplorerControlView.OptionsView.Style = DevExpress.XtraGrid.Views.WinExplorer.WinExplorerViewStyle.Large;
                    break;
                case WinExplorerViewStylesEnum.ExtraLarge:
                    DocumentExplorerControlView.OptionsView.Style = DevExpress.XtraGrid.Views.WinExplorer.WinExplorerViewStyle.ExtraLarge;
                    break;
                case WinExplorerViewStylesEnum.List:
                    DocumentExplorerControlView.OptionsView.Style = DevExpress.XtraGrid.Views.WinExplorer.WinExplorerViewStyle.List;
                    break;
                case WinExplorerViewStylesEnum.Tiles:
                    DocumentExplorerControlView.OptionsView.Style = DevExpress.XtraGrid.Views.WinExplorer.WinExplorerViewStyle.Tiles;
                    break;
            }

            SetScrollProcessing(winExplorerViewStyle == WinExplorerViewStylesEnum.List ? ScrollDirection.Horizontal : ScrollDirection.Vertical);
        }

        /// <summary>
        /// A folder is opened by selecting the matching breadcrumb node, looked up by Id; a folder
        /// missing from AllBreadNodes does nothing. A document is opened through the viewdocument
        /// action.
        /// </summary>
        private async void DocumentExplorerControlView_ItemDoubleClick(object sender, WinExplorerViewItemDoubleClickEventArgs e)
        {
            var item = DocumentExplorerControlView.GetFocusedRow() as DocumentItemInfo;
            if (item == null)
            {
                return;
            }
            selectedItem = item;
            if (selectedItem.IsFolder)
            {
                if (folderBreadNavigationProvider.AllBreadNodes.TryGetValue(item.ItemId.Id, out var breadNode))
                {
                    breadCrumbEdit1.SelectedNode = breadNode;
                }
            }
            else
            {
                await context.ExecuteAsInteractiveAsync(async i => { await info.documentExplorerViewController.InvokeMenuAction(i, "viewdocument", selectedItem.ItemId); });
            }
        }

        /// <summary>
        /// Handles two drop sources. Portal documents dragged from this grid are moved into the
        /// folder under the cursor, and only a folder item accepts them. Files from outside are
        /// saved through the controller, and the grid is then reloaded.
        /// </summary>
        private async void documentExplorerGridControl_DragDrop(object sender, DragEventArgs e)
        {
            if (e.Data is PortalDocumentDataObject)
            {
                // DragEventArgs carries screen coordinates, so they are converted to the grid's
                // client space before hit testing.
                var winExplorerHitInfo = DocumentExplorerControlView.CalcHitInfo(documentExplorerGridControl.PointToClient(new Point(e.X, e.Y)));

                if (!winExplorerHitInfo.InItem)
                {
                    return;
                }
                    
                var documentItemInfo = DocumentExplorerControlView.GetRow(winExplorerHitInfo.RowHandle) as DocumentItemInfo;
                if (documentItemInfo == null || !documentItemInfo.IsFolder)
                {
                    return;
                }
                
                await SetTag(e.Data as PortalDocumentDataObject, documentItemInfo);
                   
            }
            else
            {
                var files = e.Data.GetData(DataFormats.FileDrop) as string[];
                if (files != null && files.Any())
                {
                    await context.ExecuteAsInteractiveAsync(async i => { await info.documentExplorerViewController.SaveDropedDocuments(i, files); });
                    await LoadData();
                }
            }
        }

        /// <summary>
        /// Collects the dragged items, skipping any whose id is a folder in
        /// navigationItemFolderList, and moves them to the target folder. Nothing is sent when no
        /// document remains or the target Id is 0.
        /// </summary>
        private async Task SetTag(PortalDocumentDataObject portalDocumentDataObject, DocumentItemInfo folderMovedOn)
        {
            var selectedItems = new List<ItemUniqueId>();

            foreach (var selItem in portalDocumentDataObject.SelectedItems)
            {
                if (!navigationItemFolderList.Exists(e => e.Id == selItem.PortalFileId))
                {
                    selectedItems.Add(new ItemUniqueId(selItem.PortalFileId, selItem.PortalFileBoid));
                }
            }

            if (selectedItems.Any() && folderMovedOn.ItemId.Id != 0)
            {
                await context.ExecuteAsInteractiveAsync(async i => { await info.documentExplorerViewController.SetItemsFolder(i, selectedItems, folderMovedOn.ItemId.Id); });
            }
        }

        /// <summary>
        /// File drops are checked first and shown as Link, portal documents are shown as Copy, and
        /// anything else is refused.
        /// </summary>
        private void documentExplorerGridControl_DragOver(object sender, DragEventArgs e)
        {
            if (e.Data.GetDataPresent(DataFormats.FileDrop))
            {
                e.Effect = DragDropEffects.Link;
            }
            else if (e.Data is PortalDocumentDataObject)
            {
                e.Effect = DragDropEffects.Copy;
            }
            else
            {
                e.Effect = DragDropEffects.None;
            }
        }

        /// <summary>
        /// A left press on a document item starts a drag of that single item; folders and empty
        /// space start nothing. DoDragDrop does not return until the drag ends.
        /// </summary>
        private void DocumentExplorerControlView_MouseDown(object sender, MouseEventArgs e)
        {
            if (e.Button == MouseButtons.Left)
            {
                var hitInfo = (sender as WinExplorerView).CalcHitInfo(e.Location);
                // -1 marks a miss, so the early return covers clicks outside any item.
                var hitRowIndex = hitInfo.InItem ? hitInfo.RowHandle : -1;
                if (hitRowIndex == -1)
                {
                    return;
                }
                    
                var row = (sender as WinExplorerView).GetRow(hitRowIndex) as DocumentItemInfo;
                if (row.IsFolder)
                {
                    return;
                }
                var items = new List<DocumentItemInfo> { row };
                var dragDropObject = info.documentExplorerViewController.GetPortalDocumentDataObject(items);
                DoDragDrop(dragDropObject, DragDropEffects.Copy);
            }
        }

        /// <summary>
        /// Cancels the breadcrumb's own action menu every time it would open.
        /// </summary>
        private void breadCrumbEdit1_Properties_ShowUserActionMenu(object sender, BreadCrumbShowUserActionMenuEventArgs e)
        {
            e.Cancel = true;
        }

        /// <summary>
        /// Shows the document menu only for right clicks on a document item; its contents are built
        /// in the Opening handler. e.Location is in the grid's client space, which is why
        /// PointToScreen is called on the grid.
        /// </summary>
        private void DocumentExplorerControlView_MouseUp(object sender, MouseEventArgs e)
        {
            var hitInfo = DocumentExplorerControlView.CalcHitInfo(e.Location);
            if (e.Button == MouseButtons.Right && hitInfo.InItem == true)
            {
                var documentItemInfo = DocumentExplorerControlView.GetRow(hitInfo.RowHandle) as DocumentItemInfo;
                if (documentItemInfo == null || documentItemInfo.IsFolder)
                {
                    return;
                }
                documentMenuStrip.Show(documentExplorerGridControl.PointToScreen(e.Location));
            }
        }

        /// <summary>
        /// Applies images from the controller to the whole menu tree. An empty dictionary means
        /// there were no captioned items, so there is nothing to do.
        /// </summary>
        private void MenuStripImageProcessing(IDictionary<string, Image> imgDic)
        {
            if (imgDic.Count == 0)
            {
                return;
            }
            foreach (ToolStripMenuItem toolStripMenuItem in documentMenuStrip.Items)
            {
                ApplyMenuItemBitmapRecur(toolStripMenuItem, imgDic);
            }
        }

        /// <summary>
        /// Sets an item's image when its Tag is a MenuItem whose PictureID is a key in the
        /// dictionary, then recurses into its drop-down items. The cast holds because the menu is
        /// built only from ToolStripMenuItem objects.
        /// </summary>
        private void ApplyMenuItemBitmapRecur(ToolStripMenuItem mItem, IDictionary<string, Image> imgDic)
        {
            var browserMenuItem = mItem.Tag as MenuItem;
            if (browserMenuItem != null && imgDic.ContainsKey(browserMenuItem.PictureID))
            {
                mItem.Image = imgDic[browserMenuItem.PictureID];
            }
            if (mItem.HasDropDownItems)
            {
                foreach (var innerMitem in mItem.DropDownItems)
                {
                    ApplyMenuItemBitmapRecur((ToolStripMenuItem)innerMitem, imgDic);
                }
            }
        }

        /// <summary>
        /// Adds one top-level entry for each captioned child of ObjectActions and records their
        /// picture ids in imgDic along the way.
        /// </summary>
        private void FillMenuStripByMenuItems(ContextMenuStrip documentMenuStrip, MenuItem menus, Dictionary<string, Image> imgDic)
        {
            foreach (var menuItem in menus.get_Item("ObjectActions").GetChildren())
            {
                if (!string.IsNullOrEmpty(menuItem.CurrentCaption))
                {
                    var toolStripMenuItems = FillMenuStripRecur(menuItem, null, imgDic);
                    documentMenuStrip.Items.AddRange(toolStripMenuItems.ToArray());
                }
            }
        }

        /// <summary>
        /// Converts one MenuItem and its subtree into ToolStripMenuItems. An empty caption drops
        /// the item and all its children, and the returned list holds at most one entry. Each
        /// visited PictureID is added to imgDic with a null image, for the controller to fill
        /// later. Only leaves get a Click handler, which forwards to the MenuItem stored in Tag;
        /// parents just open their submenu.
        /// </summary>
        private List<ToolStripMenuItem> FillMenuStripRecur(MenuItem menuItem, ToolStripMenuItem q, Dictionary<string, Image> imgDic)
        {
            List<ToolStripMenuItem> menuItemList = new List<ToolStripMenuItem>();
            if (string.IsNullOrEmpty(menuItem.CurrentCaption))
            {
                return menuItemList;
            }
            if (!imgDic.ContainsKey(menuItem.PictureID))
            {
                imgDic.Add(menuItem.PictureID, null);
            }
            var mch = menuItem.GetChildren();
            if (mch.Length == 0)
            {
                var newTsMenuItem = new ToolStripMenuItem();
                {
                    newTsMenuItem.Text = menuItem.CurrentCaption;
                    newTsMenuItem.Click += (s, e) =>
                    {
                        ((s as ToolStripMenuItem).Tag as MenuItem).Click();
                    };
                }
                menuItemList.Add(newTsMenuItem);
                newTsMenuItem.Tag = menuItem;
            }
            else
            {
                var newTsMenuItem = new ToolStripMenuItem { Text = menuItem.CurrentCaption };
                newTsMenuItem.Tag = menuItem;
                menuItemList.Add(newTsMenuItem);
                foreach (var mc in mch)
                {
                    if (!string.IsNullOrEmpty(menuItem.CurrentCaption))
                    {
                        var nwList = FillMenuStripRecur(mc, null, imgDic);
                        newTsMenuItem.DropDownItems.AddRange(nwList.ToArray());
                    }
                }
            }
            return menuItemList;
        }

        /// <summary>
        /// Rebuilds the menu each time it opens, so it reflects the ObjectActions last filled by
        /// GetMenus. Clearing first also removes the designer's placeholder item. The steps run in
        /// order: build the menu and collect picture ids, let the controller supply images, then
        /// apply them.
        /// </summary>
        private void documentMenuStrip_Opening(object sender, System.ComponentModel.CancelEventArgs e)
        {
            var mw = hostControl.MenuItem;
            var imgDic = new Dictionary<string, Image>();
            documentMenuStrip.Items.Clear();
            FillMenuStripByMenuItems(documentMenuStrip, mw, imgDic);
            info.documentExplorerViewController.PopupMenuImagesProcessing(imgDic);
            MenuStripImageProcessing(imgDic);
        }

        /// <summary>
        /// Disposes the designer components along with the control.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private System.ComponentModel.IContainer components;
        private DevExpress.XtraGrid.GridControl documentExplorerGridControl;
        private DevExpress.XtraGrid.Views.WinExplorer.WinExplorerView DocumentExplorerControlView;
        private DevExpress.XtraGrid.Columns.GridColumn colDescription;
        private DevExpress.XtraGrid.Columns.GridColumn colDocumentText;
        private DevExpress.XtraGrid.Columns.GridColumn colExtraLargeImage;
        private DevExpress.XtraGrid.Columns.GridColumn colLargeImage;
        private DevExpress.XtraGrid.Columns.GridColumn colMediumImage;
        private DevExpress.XtraGrid.Columns.GridColumn colSmallImage;
        private DevExpress.XtraGrid.Columns.GridColumn colSelected;
        private DevExpress.XtraGrid.Columns.GridColumn colEnabled;
        private DevExpress.XtraGrid.Columns.GridColumn colDocumentType;
        private DevExpress.XtraEditors.BreadCrumbEdit breadCrumbEdit1;
        private DevExpress.XtraEditors.Behaviors.BreadCrumbEvents breadCrumbEvents1;
        private System.Windows.Forms.ContextMenuStrip documentMenuStrip;
        private System.Windows.Forms.ToolStripMenuItem toolStripMenuItem1;

        /// <summary>
        /// Designer layout: the breadcrumb is docked at the top and the grid fills the rest.
        /// Columns are bound to DocumentItemInfo properties by name and assigned to the explorer
        /// view's roles. DocumentType is the group column, sorted ascending. The List style set
        /// here is replaced by SetViewStyle during Init.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            DevExpress.XtraEditors.Controls.EditorButtonImageOptions editorButtonImageOptions1 = new DevExpress.XtraEditors.Controls.EditorButtonImageOptions();
            DevExpress.Utils.SerializableAppearanceObject serializableAppearanceObject1 = new DevExpress.Utils.SerializableAppearanceObject();
            DevExpress.Utils.SerializableAppearanceObject serializableAppearanceObject2 = new DevExpress.Utils.SerializableAppearanceObject();
            DevExpress.Utils.SerializableAppearanceObject serializableAppearanceObject3 = new DevExpress.Utils.SerializableAppearanceObject();
            DevExpress.Utils.SerializableAppearanceObject serializableAppearanceObject4 = new DevExpress.Utils.SerializableAppearanceObject();
            this.documentExplorerGridControl = new DevExpress.XtraGrid.GridControl();
            this.documentMenuStrip = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.toolStripMenuItem1 = new System.Windows.Forms.ToolStripMenuItem();
            this.DocumentExplorerControlView = new DevExpress.XtraGrid.Views.WinExplorer.WinExplorerView();
            this.colDescription = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colDocumentText = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colExtraLargeImage = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colLargeImage = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colMediumImage = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colSmallImage = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colSelected = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colEnabled = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colDocumentType = new DevExpress.XtraGrid.Columns.GridColumn();
            this.breadCrumbEdit1 = new DevExpress.XtraEditors.BreadCrumbEdit();
            this.breadCrumbEvents1 = new DevExpress.XtraEditors.Behaviors.BreadCrumbEvents(this.components);
            ((System.ComponentModel.ISupportInitialize)(this.documentExplorerGridControl)).BeginInit();
            this.documentMenuStrip.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.DocumentExplorerControlView)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.breadCrumbEdit1.Properties)).BeginInit();
            this.SuspendLayout();
            // 
            // documentExplorerGridControl
            // 
            this.documentExplorerGridControl.AllowDrop = true;
            this.documentExplorerGridControl.DataSource = typeof(DocumentItemInfo);
            this.documentExplorerGridControl.Dock = System.Windows.Forms.DockStyle.Fill;
            this.documentExplorerGridControl.Location = new System.Drawing.Point(0, 22);
            this.documentExplorerGridControl.MainView = this.DocumentExplorerControlView;
            this.documentExplorerGridControl.Name = "documentExplorerGridControl";
            this.documentExplorerGridControl.Size = new System.Drawing.Size(416, 319);
            this.documentExplorerGridControl.TabIndex = 0;
            this.documentExplorerGridControl.ViewCollection.AddRange(new DevExpress.XtraGrid.Views.Base.BaseView[] {
            this.DocumentExplorerControlView});
            this.documentExplorerGridControl.DragDrop += new System.Windows.Forms.DragEventHandler(this.documentExplorerGridControl_DragDrop);
            this.documentExplorerGridControl.DragOver += new System.Windows.Forms.DragEventHandler(this.documentExplorerGridControl_DragOver);
            // 
            // documentMenuStrip
            // 
            this.documentMenuStrip.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.toolStripMenuItem1});
            this.documentMenuStrip.Name = "contextMenuStrip1";
            this.documentMenuStrip.RenderMode = System.Windows.Forms.ToolStripRenderMode.System;
            this.documentMenuStrip.Size = new System.Drawing.Size(181, 26);
            this.documentMenuStrip.Text = "tesst1";
            this.documentMenuStrip.Opening += new System.ComponentModel.CancelEventHandler(this.documentMenuStrip_Opening);
            // 
            // toolStripMenuItem1
            // 
            this.toolStripMenuItem1.Name = "toolStripMenuItem1";
            this.toolStripMenuItem1.Size = new System.Drawing.Size(180, 22);
            this.toolStripMenuItem1.Text = "toolStripMenuItem1";
            // 
            // DocumentExplorerControlView
            // 
            this.DocumentExplorerControlView.Appearance.EmptySpace.BackColor = System.Drawing.Color.WhiteSmoke;
            this.DocumentExplorerControlView.Appearance.EmptySpace.Options.UseBackColor = true;
            this.DocumentExplorerControlView.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder;
            this.DocumentExplorerControlView.Columns.AddRange(new DevExpress.XtraGrid.Columns.GridColumn[] {
            this.colDescription,
            this.colDocumentText,
            this.colExtraLargeImage,
            this.colLargeImage,
            this.colMediumImage,
            this.colSmallImage,
            this.colSelected,
            this.colEnabled,
            this.colDocumentType});
            this.DocumentExplorerControlView.ColumnSet.CheckBoxColumn = this.colSelected;
            this.DocumentExplorerControlView.ColumnSet.DescriptionColumn = this.colDescription;
            this.DocumentExplorerControlView.ColumnSet.EnabledColumn = this.colEnabled;
            this.DocumentExplorerControlView.ColumnSet.ExtraLargeImageColumn = this.colExtraLargeImage;
            this.DocumentExplorerControlView.ColumnSet.GroupColumn = this.colDocumentType;
            this.DocumentExplorerControlView.ColumnSet.LargeImageColumn = this.colLargeImage;
            this.DocumentExplorerControlView.ColumnSet.MediumImageColumn = this.colMediumImage;
            this.DocumentExplorerControlView.ColumnSet.SmallImageColumn = this.colSmallImage;
            this.DocumentExplorerControlView.ColumnSet.TextColumn = this.colDocumentText;
            this.DocumentExplorerControlView.GridControl = this.documentExplorerGridControl;
            this.DocumentExplorerControlView.GroupCount = 1;
            this.DocumentExplorerControlView.Name = "DocumentExplorerControlView";
            this.DocumentExplorerControlView.OptionsBehavior.Editable = false;
            this.DocumentExplorerControlView.OptionsImageLoad.AnimationType = DevExpress.Utils.ImageContentAnimationType.Slide;
            this.DocumentExplorerControlView.OptionsView.Style = DevExpress.XtraGrid.Views.WinExplorer.WinExplorerViewStyle.List;
            this.DocumentExplorerControlView.SortInfo.AddRange(new DevExpress.XtraGrid.Columns.GridColumnSortInfo[] {
            new DevExpress.XtraGrid.Columns.GridColumnSortInfo(this.colDocumentType, DevExpress.Data.ColumnSortOrder.Ascending)});
            this.DocumentExplorerControlView.ItemDoubleClick += new DevExpress.XtraGrid.Views.WinExplorer.WinExplorerViewItemDoubleClickEventHandler(this.DocumentExplorerControlView_ItemDoubleClick);
            this.DocumentExplorerControlView.FocusedRowChanged += new DevExpress.XtraGrid.Views.Base.FocusedRowChangedEventHandler(this.DocumenExplorerControlView_FocusedRowChanged);
            this.DocumentExplorerControlView.MouseDown += new System.Windows.Forms.MouseEventHandler(this.DocumentExplorerControlView_MouseDown);
            this.DocumentExplorerControlView.MouseUp += new System.Windows.Forms.MouseEventHandler(this.DocumentExplorerControlView_MouseUp);
            // 
            // colDescription
            // 
            this.colDescription.FieldName = "Description";
            this.colDescription.Name = "colDescription";
            this.colDescription.Visible = true;
            this.colDescription.VisibleIndex = 0;
            // 
            // colDocumentText
            // 
            this.colDocumentText.FieldName = "DocumentText";
            this.colDocumentText.Name = "colDocumentText";
            this.colDocumentText.Visible = true;
            this.colDocumentText.VisibleIndex = 0;
            // 
            // colExtraLargeImage
            // 
            this.colExtraLargeImage.FieldName = "ExtraLargeImage";
            this.colExtraLargeImage.Name = "colExtraLargeImage";
            this.colExtraLargeImage.Visible = true;
            this.colExtraLargeImage.VisibleIndex = 0;
            // 
            // colLargeImage
            // 
            this.colLargeImage.FieldName = "LargeImage";
            this.colLargeImage.Name = "colLargeImage";
            this.colLargeImage.Visible = true;
            this.colLargeImage.VisibleIndex = 0;
            // 
            // colMediumImage
            // 
            this.colMediumImage.FieldName = "MediumImage";
            this.colMediumImage.Name = "colMediumImage";
            this.colMediumImage.Visible = true;
            this.colMediumImage.VisibleIndex = 0;
            // 
            // colSmallImage
            // 
            this.colSmallImage.FieldName = "SmallImage";
            this.colSmallImage.Name = "colSmallImage";
            this.colSmallImage.Visible = true;
            this.colSmallImage.VisibleIndex = 0;
            // 
            // colSelected
            // 
            this.colSelected.FieldName = "Selected";
            this.colSelected.Name = "colSelected";
            this.colSelected.Visible = true;
            this.colSelected.VisibleIndex = 0;
            // 
            // colEnabled
            // 
            this.colEnabled.FieldName = "Enabled";
            this.colEnabled.Name = "colEnabled";
            this.colEnabled.Visible = true;
            this.colEnabled.VisibleIndex = 1;
            // 
            // colDocumentType
            // 
            this.colDocumentType.FieldName = "DocumentType";
            this.colDocumentType.Name = "colDocumentType";
            this.colDocumentType.Visible = true;
            this.colDocumentType.VisibleIndex = 1;
            // 
            // breadCrumbEdit1
            // 
            this.breadCrumbEdit1.Dock = System.Windows.Forms.DockStyle.Top;
            this.breadCrumbEdit1.Location = new System.Drawing.Point(0, 0);
            this.breadCrumbEdit1.Name = "breadCrumbEdit1";
            this.breadCrumbEdit1.Properties.AllowDropDownWhenReadOnly = DevExpress.Utils.DefaultBoolean.False;
            this.breadCrumbEdit1.Properties.AllowEdit = false;
            this.breadCrumbEdit1.Properties.Buttons.AddRange(new DevExpress.XtraEditors.Controls.EditorButton[] {
            new DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.DropDown, "", -1, true, false, false, editorButtonImageOptions1, new DevExpress.Utils.KeyShortcut(System.Windows.Forms.Keys.None), serializableAppearanceObject1, serializableAppearanceObject2, serializableAppearanceObject3, serializableAppearanceObject4, "", null, null, DevExpress.Utils.ToolTipAnchor.Default)});
            this.breadCrumbEdit1.Properties.CloseUpKey = new DevExpress.Utils.KeyShortcut(System.Windows.Forms.Keys.None);
            this.breadCrumbEdit1.Properties.ShowPathSuggestions = false;
            this.breadCrumbEdit1.Properties.ShowUserActionMenu += new DevExpress.XtraEditors.BreadCrumbShowUserActionMenuEventHandler(this.breadCrumbEdit1_Properties_ShowUserActionMenu);
            this.breadCrumbEdit1.Size = new System.Drawing.Size(416, 22);
            this.breadCrumbEdit1.TabIndex = 1;
            // 
            // DocumentExplorerView
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.documentExplorerGridControl);
            this.Controls.Add(this.breadCrumbEdit1);
            this.Name = "DocumentExplorerView";
            this.Size = new System.Drawing.Size(416, 341);
            ((System.ComponentModel.ISupportInitialize)(this.documentExplorerGridControl)).EndInit();
            this.documentMenuStrip.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.DocumentExplorerControlView)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.breadCrumbEdit1.Properties)).EndInit();
            this.ResumeLayout(false);
        }
    }
}
