/*
 * Hosts a preview pane beside a browse grid: on create it loads the stored layout for the business
 * object and, if one exists, gets a preview manager from the container and gives it this object as
 * its provider. Form lifecycle calls (layout, layout complete, close, hide) are forwarded to that
 * manager inside an execution-time trace; an exception is logged and clears the manager, which
 * stops all later forwarding. Grid row selection sets SelectedItem, which refreshes the previews.
 * Preview queries get SQL variable declarations for the selected item and current user as a
 * prefix, and go through ReplaceSQL with the grid's current row values before the portal runs
 * them. Custom menu items from GetMenuItems are built once on create and merged into the grid's
 * menus and context menu.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using Nortavex.BW2Client.Extensions;
using Nortavex.ObjectModel;
using Nortavex.Controls.Calendar;
using Nortavex.Diagnostics;
using Nortavex.Diagnostics.Extensions;
using Nortavex.Previews;
using Nortavex.Previews.Models;
using Nortavex.Utils;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using Control = OblaTec.BW2Browser.Forms.Control;

namespace Nortavex.Business.Preview
{
#pragma warning disable CL
    /// <summary>
    /// Subclasses supply extra menu items through GetMenuItems and may override CreateLayout,
    /// RefreshPreviews, the data-access methods and the after-read and after-update hooks.
    /// </summary>
    public class CustomizablePreview : OblaTec.BusinessSuite.BusinessSuiteBase, IPreviewDataProvider, IControlDataProvider,
        OblaTec.BW2Browser.Controls.IMenuProvider
    {
        /// <summary>
        /// Shared by all instances and exposed through PreviewTrace; every timing and error record
        /// in this class goes to it.
        /// </summary>
        private static readonly TraceSource previewTrace = new TraceSource("Client.Preview.Engine");
        public CustomizablePreview()
        {
        }
        /// <summary>
        /// Matched against ControlEventArg.Name in OnControlEvent, together with the constant
        /// below.
        /// </summary>
        private const string SelectRowEventName = "SelectRow";
        private const string RefreshingDataEventName = "RefreshingData";
        #region IControlDataProvider
        /// <summary>
        /// Captured from Portal in OnCreate; the query methods, the context variables and the
        /// document actions use it, so they rely on OnCreate having run first.
        /// </summary>
        private Portal dataProviderPortal;
        #endregion
        /// <summary>
        /// Empty until a grid row is selected, and set back to Empty when a grid refresh leaves no
        /// rows.
        /// </summary>
        private ItemUniqueId selectedItem = ItemUniqueId.Empty;
        //used for locking
        private object lockSelectedItem = new object();
        /// <summary>
        /// Null when no active layout is stored; in that case no preview manager is created.
        /// </summary>
        private LayoutInfo layout;
        /// <summary>
        /// Created in OnLayoutComplete over MainGrid; its MenuChanged event is raised again through
        /// this object's MenuChanged.
        /// </summary>
        private OblaTec.BW2Browser.Controls.TreeGridMenuProvider menuProvider;



        /// <summary>
        /// Built once in OnCreate from GetMenuItems and keyed by MenuItemInfo.Key; it stays null
        /// when that call yields no items. GetMenus and the context menu look items up here by key,
        /// so later GetMenuItems calls must return keys that were present at create time.
        /// </summary>
        private IDictionary<string, OblaTec.BW2Browser.Tools.MenuItem> menuItems;

        /// <summary>
        /// ItemUniqueId for the currently selected item in the browse
        /// </summary>
        public ItemUniqueId SelectedItem
        {
            get
            {
                lock ( this.lockSelectedItem )
                {
                    return this.selectedItem;
                }
            }
            set
            {
                lock ( this.lockSelectedItem )
                {
                    // The comparison and the assignment happen under the lock; assigning the
                    // current value returns without a refresh, so repeated SelectRow events for
                    // one row do not reload the previews.
                    if ( this.selectedItem != value )
                        this.selectedItem = value;
                    else
                        return;
                }

                // Passes false because the selection changed; OnServerEventItemUpdated passes true
                // when the selected item itself was changed.
                this.RefreshPreviews(false);
            }
        }

        /// <summary>
        /// Gets the main grid
        /// </summary>
        protected TreeGrid MainGrid { get; private set; }

        OblaTec.BW2Browser.Portal IControlDataProvider.Portal
        {
            get { return this.dataProviderPortal; }
        }

        IUserSetting IControlDataProvider.UserSettings
        {
            get { return base.UserSettings; }
        }

        /// <summary>
        /// ID of the business object this browse belongs to; CreateLayout looks up the stored
        /// preview layout by it.
        /// </summary>
        public long BOID
        {
            get { return base.BusinessObject.ID; }
        }

        /// <summary>
        /// Skipped while entering edit mode and once the manager has been cleared. A failed refresh
        /// logs the error and clears PreviewManager, so no later refresh, layout, close or hide
        /// call reaches the manager.
        /// </summary>
        protected virtual void RefreshPreviews(bool isUpdated)
        {
            if ( this.EnteringEditmode )
                return;

            if (this.PreviewManager == null)
                return;

            try
            {
                this.PreviewTrace.TraceExecutionTime(() =>
                {
                    PreviewManager.Refresh(isUpdated);
                }, this.GetTraceExecutionContext("RefreshPreviews"));
            }
            catch ( Exception ex )
            {
                this.PreviewTrace.Error(ex, this.GetErrorMessage("RefreshPreviews"));
                this.PreviewManager = null;
            }
        }

        /// <summary>
        /// Set only in OnCreate when a layout exists, and cleared by any failing forwarded call;
        /// each forwarding method checks it for null first.
        /// </summary>
        protected IPreviewManager PreviewManager { get; private set; } 
        /// <summary>
        /// Reads the layout XML for BOID through CustomizePreviews, which caches it per business
        /// object ID, and deserializes it into LayoutInfo; OnCreate treats a null result as meaning
        /// no preview is shown.
        /// </summary>
        protected virtual LayoutInfo CreateLayout()
        {
            String xmlPreviewLayout = CustomizePreviews.GetPreviewLayout(this.BOID);
            return xmlPreviewLayout.Deserialize<LayoutInfo>();
        }

        protected override void OnCreate()
        {
            base.OnCreate();
            // Stored before the preview manager is initialised with this object as its provider.
            dataProviderPortal = Portal;

            try
            {
                PreviewTrace.TraceExecutionTime(() =>
                {
                    var menuItemCollection = GetMenuItems();

                    // menuItems stays null when this check finds no items; each MenuItemInfo
                    // otherwise becomes a menu item registered in base.Menus by GetMenuItem.
                    if (!menuItemCollection.IsEmpty())
                        menuItems = menuItemCollection.ToDictionary(k => k.Key, v => this.GetMenuItem(v));
        
                    layout = this.CreateLayout();
                    if (layout != null)
                    {
                        // The manager comes from the container and only exists when a layout was
                        // found; Init hands this instance to it as data and layout provider.
                        PreviewManager = ContainerFactory.GetItem<IPreviewManager>();
                        PreviewManager.Init(this);
                    }
                }, GetTraceExecutionContext("OnCreate"));
            }
            catch ( Exception ex )
            {
                // A failure anywhere in the block, including menu building or layout parsing,
                // leaves the form working without previews.
                this.PreviewTrace.Error(ex, this.GetErrorMessage("OnCreate"));
                this.PreviewManager = null;
            }
        }

        /// <summary>
        /// Called again for every GetMenus, GetSupportedMenuKeys and context-menu request, not only
        /// on create; overrides should return the same keys each time because the built items are
        /// looked up by key in menuItems.
        /// </summary>
        protected virtual ICollection<MenuItemInfo> GetMenuItems()
        {
            return null;
        }

        protected override void OnLayout()
        {
            base.OnLayout();
            if ( this.EnteringEditmode || this.PreviewManager == null )
                return;

            try
            {
                PreviewTrace.TraceExecutionTime(() =>
                {           
                    // The layout kind is chosen by the parent form's exact runtime type; a parent
                    // type missing from layoutTypes makes the indexer throw, which the catch below
                    // turns into disabling previews. More types can be added with
                    // RegisterCustomLayoutType.
                    this.PreviewManager.OnLayout(layoutTypes[Parent.GetType()]);
                }, this.GetTraceExecutionContext("OnLayout"));
            }
            catch ( Exception ex )
            {
                this.PreviewTrace.Error(ex, this.GetErrorMessage("OnLayout"));
                this.PreviewManager = null;
            }
        }

        protected override void OnLayoutComplete()
        {
            base.OnLayoutComplete();
            if ( this.EnteringEditmode )
                return;

            try
            {
                // Takes the first TreeGrid among the host's controls as the main grid; First
                // throws when there is none, which is caught below and also disables previews.
                MainGrid = Host.GetControls().OfType<TreeGrid>().First();
                menuProvider = new OblaTec.BW2Browser.Controls.TreeGridMenuProvider(MainGrid);
                menuProvider.MenuChanged += this.OnMenuChanged;

                // The grid and menu provider are set up before this check, so GetMenus and
                // GetSupportedMenuKeys still work when no layout exists.
                if (this.PreviewManager == null)
                    return;

                PreviewTrace.TraceExecutionTime(() =>
                {
                    this.PreviewManager.OnLayoutComplete();
                }, this.GetTraceExecutionContext("OnLayoutComplete"));
            }
            catch ( Exception ex )
            {
                this.PreviewTrace.Error(ex, this.GetErrorMessage("OnLayoutComplete"));
                this.PreviewManager = null;
            }
        }

        /// <summary>
        /// Raises the event again with this object as sender, because GetMenuProvider hands this
        /// object, not the grid provider, to the host.
        /// </summary>
        protected void OnMenuChanged(object sender, EventArgs args)
        {
            if ( this.MenuChanged != null )
                this.MenuChanged(this, args);
        }

        protected override void OnClose(ref bool cancel)
        {
            if (this.EnteringEditmode || this.PreviewManager == null)
            {
                base.OnClose(ref cancel);
                return;
            }

            try
            {
                // A ref parameter cannot be captured by a lambda, so the flag goes through a local
                // and is written back after the manager has had the chance to set it.
                var cancelCopy = cancel;
                PreviewTrace.TraceExecutionTime(() => PreviewManager.OnClose(ref cancelCopy), this.GetTraceExecutionContext("OnClose"));
                cancel = cancelCopy;
            }
            catch ( Exception ex )
            {
                this.PreviewTrace.Error(ex, this.GetErrorMessage("OnClose"));
                this.PreviewManager = null;
            }

            // When the manager asks to cancel, the base close is skipped. After a manager failure,
            // cancel keeps its incoming value and the base close still runs if that value is
            // false.
            if ( cancel )
                return;

            base.OnClose(ref cancel);
        }

        protected override void OnHide()
        {
            base.OnHide();
            if ( this.EnteringEditmode || this.PreviewManager == null )
                return;

            try
            {
                PreviewTrace.TraceExecutionTime(() => 
                {
                    PreviewManager.OnHide();
                    // The null check covers a hide that happens before OnLayoutComplete created
                    // the grid menu provider.
                    if (menuProvider == null) return;
                    menuProvider.MenuChanged -= this.OnMenuChanged;
                }, this.GetTraceExecutionContext("OnHide"));
            }
            catch ( Exception ex )
            {
                this.PreviewTrace.Error(ex, this.GetErrorMessage("OnHide"));
                this.PreviewManager = null;
            }
        }

        #region IPreviewDataProvider

        /// <summary>
        /// Each query is prefixed with the context variable declarations and processed by
        /// ReplaceSQL before the portal runs it.
        /// </summary>
        public virtual async Task<IDictionary<string, IEnumerable<ITableRow>>> GetTableRowsAsync(IDictionary<string, string> sqls)
        {
            sqls = ReplaceSqlInPreviewQueries(sqls);
            return await dataProviderPortal.GetTableRowsAsync(sqls);
        }

        public virtual async Task<IDictionary<string, Table>> GetTablesAsync(IDictionary<string, string> sqls)
        {
            sqls = ReplaceSqlInPreviewQueries(sqls);
            return await dataProviderPortal.GetTablesAsync(sqls);
        }

        /// <summary>
        /// Builds a new dictionary with the same keys, leaving the caller's dictionary unchanged.
        /// The grid's current row values go to ReplaceSQL only when a grid exists and has a current
        /// row; otherwise null is passed. For example, a query "SELECT 1" becomes the four DECLARE
        /// lines, a newline, then the processed query.
        /// </summary>
        private IDictionary<string, string> ReplaceSqlInPreviewQueries(IDictionary<string, string> sqls)
        {
            String contextValiables =  this.GetContextValiables();
            IDictionary dict = null;
            if(MainGrid != null)
            {
                var currentTable = MainGrid.InnerTable;
                if (currentTable.RowCount > 0 && currentTable.CurrentRowIndex >= 0)
                {
                    dict = currentTable.GetRowValues(currentTable.CurrentRowIndex);
                }
            }       
            sqls = sqls.ToDictionary(i => i.Key, i => string.Join(Environment.NewLine, contextValiables, this.ReplaceSQL(i.Value, true, dict, true)));
            return sqls;
        }

        /// <summary>
        /// Wraps one query under the key "sql" and goes through GetTablesAsync, so overrides and
        /// the context prefix apply; First throws if the result holds no tables.
        /// </summary>
        public virtual async Task<Table> GetTableAsync(string sql)
        {
            var dictSqls = new Dictionary<string, string>() { { "sql", sql } };
            var result = await this.GetTablesAsync(dictSqls);
            return result.First().Value;
        }

        private String GetContextValiables()
        {
            string[] values = new []
            {
                string.Format("DECLARE @selectedItemId BIGINT = {0};", SelectedItem.Id),
                string.Format("DECLARE @currentUserId BIGINT = {0};", this.dataProviderPortal.User.ID),
                string.Format("DECLARE @isAdmin BIT = {0};", this.dataProviderPortal.User.IsAdmin ? 1 : 0),
                string.Format("DECLARE @currentLanguage varchar(2) = '{0}';", (this.dataProviderPortal.User.CurrentLanguage + string.Empty).Replace("'", "''"))
            };

            return string.Join(Environment.NewLine, values);
        }

        #endregion

        /// <summary>
        /// Serialized form of the same context that GetTraceExecutionContext builds, used as the
        /// text of error records; Code is null when there is no business object.
        /// </summary>
        private String GetErrorMessage(String eventName)
        {
            var eventInfo = new LogContextInfo
            {
                SourceType = this.GetType().FullName,
                Code = BusinessObject?.Code,
                EventName = eventName
            };

            return eventInfo.Serialize(true);
        }

        private LogContextInfo GetTraceExecutionContext(String eventName)
        {
            return new LogContextInfo
            {
                SourceType = this.GetType().FullName,
                Code = BusinessObject?.Code,
                EventName = eventName
            };
        }

        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            base.OnControlEvent(sender, e);

            // Only TreeGrid events are handled, and grids whose name starts with an underscore are
            // ignored.
            if ( sender is OblaTec.BW2Browser.Controls.TreeGrid == false )
                return;
            if ( sender.Name.StartsWith("_") )
            {
                return;
            }

            switch ( e.Name )
            {
                case SelectRowEventName:
                    var grid = sender as TreeGrid;
                    // Goes through the SelectedItem setter, which refreshes previews only when the
                    // ID pair differs from the current one.
                    this.SelectedItem = new ItemUniqueId(grid.SelectedItemID, grid.SelectedItemBOID);
                    break;
                case RefreshingDataEventName:
                    // A refresh that leaves the grid empty clears the selection, which refreshes
                    // the previews unless it was already Empty.
                    if ( ( e as TreeGrid.RefreshingData ).Table.RowCount == 0 )
                    {
                        this.SelectedItem = ItemUniqueId.Empty;
                    }
                    break;
                default:
                    // For a context-menu request, the row menu holds the items with
                    // IsThereContextMenu set whose visibility function accepts whether an item is
                    // selected (Id not 0). this.menuItems is the field; the local of the same name
                    // holds the filtered result. RowContextMenu is left unchanged when no item
                    // qualifies.
                    if ( e is TreeGrid.OnShowContextMenu )
                    {
                        var menuItemsInfo = this.GetMenuItems();
                        var menuItems = menuItemsInfo?.Where(i => i.IsThereContextMenu && i.IsVisibleFunc(SelectedItem.Id != 0)).Select(i => this.menuItems[i.Key]).ToArray();

                        if ( menuItems != null && menuItems.Any() )
                        {
                            var contextMenu = new MenuBar();
                            contextMenu.Add(menuItems);

                            ( sender as TreeGrid ).RowContextMenu = contextMenu;
                        }
                    }
                    break;
            }
        }

        /// <summary>
        /// Refreshes with isUpdated true only when the form is still open and the updated item is
        /// the selected one; updates to other items are ignored.
        /// </summary>
        protected override void OnServerEventItemUpdated(long ItemID, BusinessObjectInfo boi)
        {
            base.OnServerEventItemUpdated(ItemID, boi);
            if ( this.IsClosed )
                return;

            if ( this.SelectedItem.Id != ItemID )
                return;

            this.RefreshPreviews(true);
        }

        public event IMenuProvider.MenuChangedEventHandler MenuChanged;

        /// <summary>
        /// Returning this lets the host ask this object for menus, so the custom items are merged
        /// with the grid's own.
        /// </summary>
        public override IMenuProvider GetMenuProvider()
        {
            return this;
        }

        /// <summary>
        /// Returns nothing until OnLayoutComplete has created the grid provider. Custom items go
        /// right after the grid's "DeleteItem" entry, or at the end when it is absent. Each visible
        /// item is inserted at the same index, so they appear in reverse order: with DeleteItem at
        /// index 2, A is inserted at 3, then B at 3, which pushes A to 4.
        /// </summary>
        public IEnumerable<OblaTec.BW2Browser.Tools.MenuItem> GetMenus()
        {
            if ( menuProvider == null )
                return Enumerable.Empty<OblaTec.BW2Browser.Tools.MenuItem>();
            List<OblaTec.BW2Browser.Tools.MenuItem> menus = new List<OblaTec.BW2Browser.Tools.MenuItem>(menuProvider.GetMenus());

            if ( menuItems.IsEmpty() )
                return menus;

            // The check above uses the items built on create, while the loop takes a fresh
            // GetMenuItems result and looks each of its keys up in menuItems.
            var menuItemCollection = this.GetMenuItems();

            int deleteItemIndex = menus.FindIndex(i => i.Key == "DeleteItem");
            int insertPosition = (deleteItemIndex >= 0) ? deleteItemIndex + 1 : menus.Count();
            foreach ( var info in menuItemCollection )
            {
                if(info.IsVisibleFunc(this.SelectedItem.Id != 0))
                    menus.Insert(insertPosition, menuItems[info.Key]);
            }

            return menus;
        }

        /// <summary>
        /// Adds every custom key whatever its visibility, unlike GetMenus, which filters by
        /// IsVisibleFunc.
        /// </summary>
        public IEnumerable<String> GetSupportedMenuKeys()
        {
            if ( menuProvider == null )
                return Enumerable.Empty<String>();

            var keys = new List<String>(menuProvider.GetSupportedMenuKeys());


            var menuItemCollection = this.GetMenuItems();
            if ( menuItemCollection.IsEmpty())
                return keys;

            keys.AddRange(menuItemCollection.Select(i => i.Key));

            return keys;
        }

        #region Layout Provider

        public string GetOwnerBusinessObjectGuid()
        {
            return this.BusinessObject.GUID;
        }

        /// <summary>
        /// Returns null for null info. Only template SQL goes through ReplaceSQL here, and without
        /// row values; any other SQL info is returned as its ToString text.
        /// </summary>
        public string GetSQL(SQLBaseInfo info)
        {
            if (info == null)
                return null;


            var sql = info.ToString();
            //TemplateSQL must be processed (in order to checkOut ?VariableName)
            if (info is TemplateSQLInfo)
                return this.ReplaceSQL(sql, false, null, false);

            return sql;
        }

        /// <summary>
        /// The layout parsed in OnCreate; null when none was stored.
        /// </summary>
        public Nortavex.Previews.Models.LayoutInfo GetLayoutConfig()
        {
            return this.layout;
        }

        /// <summary>
        /// Template layouts are looked up by the template's Code.
        /// </summary>
        public string GetTemplateLayoutSource(ViewTemplateInfo viewTemplate)
        {
            return CustomizePreviewTemplates.GetPreviewTemplateLayout(viewTemplate.Code);
        }

        /// <summary>
        /// The base returns null; subclasses can override it to supply images for a property.
        /// </summary>
        public virtual System.Collections.Generic.Dictionary<string, byte[]> GetEmbeddedImages(string propertyName)
        {
            return null;
        }

        /// <summary>
        /// Opens the item, saves a copy and closes it; returns without action when the item is not
        /// a DocumentBase. The finally block closes the document when SaveCopyAs throws before the
        /// close inside the try.
        /// </summary>
        public void SaveDocumentAsCopy(long id)
        {
            var copyDoc = this.dataProviderPortal.OpenItem(id, BusinessItem.OpenStyle.Normal, null) as OblaTec.BusinessSuite.Documents.DocumentBase;
            if (copyDoc == null)
                return;
            try
            {
                copyDoc.SaveCopyAs();
                copyDoc.Close();
            }
            finally
            {
                if (!copyDoc.IsClosed)
                    copyDoc.Close();
            }

            return;
        }

        /// <summary>
        /// Same open, act and close pattern as SaveDocumentAsCopy, printing the document.
        /// </summary>
        public void PrintDocument(long id)
        {
            var copyDoc = this.dataProviderPortal.OpenItem(id, BusinessItem.OpenStyle.Normal, null) as OblaTec.BusinessSuite.Documents.DocumentBase;
            if (copyDoc == null)
                return;
            try
            {
                copyDoc.Print();
                copyDoc.Close();
            }
            finally
            {
                if (!copyDoc.IsClosed)
                    copyDoc.Close();
            }

            return;
        }

        /// <summary>
        /// Same pattern for a FileDocument, which is saved to the archive.
        /// </summary>
        public void SaveFileAsDocument(long id)
        {
            var copyDoc = this.dataProviderPortal.OpenItem(id, BusinessItem.OpenStyle.Normal, null) as OblaTec.BusinessSuite.Documents.FileDocument;
            if (copyDoc == null)
                return;
            try
            {
                copyDoc.SaveToArchive();
                copyDoc.Close();
            }
            finally
            {
                if (!copyDoc.IsClosed)
                    copyDoc.Close();
            }

            return;
        }

        /// <summary>
        /// Takes a copy of the file document's content through GetDocumentCopy and shows the
        /// appointment import wizard with that path.
        /// </summary>
        public void ShowICalImportWizard(long id)
        {
            var itemWithTempFile = this.dataProviderPortal.OpenItem(id, BusinessItem.OpenStyle.Normal, null) as OblaTec.BusinessSuite.Documents.FileDocument;
            string tmpFilePath = itemWithTempFile.GetDocumentCopy();

            var import = (IImportWizard)this.dataProviderPortal.CreateItem(Constants.Activities.Objects.ImportAppointmentsWizard.Guid, false);
            import.FilePath = tmpFilePath;
            import.Show();
        }
        #endregion
        /// <summary>
        /// Registers the item in base.Menus with its key, caption, picture and tooltip (empty when
        /// none) and wires its click. A ShowingMenuItemInfo opens the item with its GUID; any other
        /// info is treated as ActionMenuItemInfo and runs its task on the grid's selected IDs.
        /// </summary>
        private OblaTec.BW2Browser.Tools.MenuItem GetMenuItem(MenuItemInfo info)
        {
            if ( info == null )
                throw new ArgumentNullException(nameof(info));

            var menuItem = base.Menus.Add(info.Key, info.CaptionKey, info.PictureKey, info.ToolTipKey ?? string.Empty);
            if(info is ShowingMenuItemInfo)
            {
                menuItem.OnClick += async (i, b) => await this.ShowItem((info as ShowingMenuItemInfo).ItemGuid);
                return menuItem;
            }

            var actionInfo = info as ActionMenuItemInfo;
            menuItem.OnClick += async (i, b) => await ExecuteAction(actionInfo.ActionTask);
            return menuItem;
        }

        private async Task ShowItem(String itemGuid)
        {
            var item = this.CreateItem(itemGuid, false);
            item.Show();

            await Task.FromResult<Object>(null);
        }

        /// <summary>
        /// GetSelectedIDs returns the main selection and may set the additional IDs through the ref
        /// argument; both arrays go to the action task.
        /// </summary>
        private async Task ExecuteAction(Func<Int64[], Int64[], Task> actionTask)
        {
            long[] additionalSelectedIds = null;
            var selectedIds = MainGrid.GetSelectedIDs(ref additionalSelectedIds);

            await actionTask(selectedIds, additionalSelectedIds);
        }

        public System.Diagnostics.TraceSource PreviewTrace
        {
            get
            {
                return previewTrace;
            }
        }

        /// <summary>
        /// Hook for subclasses; the base implementation completes at once, as does the one below.
        /// </summary>
        public virtual async Task OnAfterReadAction(ItemUniqueId item)
        {
            await Task.FromResult<Object>(null);
        }

        public virtual async Task OnAfterUpdateContent(ItemUniqueId item, string previewName)
        {
            await Task.FromResult(previewName);
        }

        public virtual int DeleySecondsForAfterUpdateContentAction => 0;

        /// <summary>
        /// Maps the parent form's exact type to the layout kind that OnLayout passes to the
        /// manager; the lookup is by exact Type, so subclasses of these types do not match. Shared
        /// by all instances.
        /// </summary>
        private static readonly IDictionary<Type, LayoutTypeEnum> layoutTypes = new Dictionary<Type, LayoutTypeEnum>()
        {
            {typeof(OblaTec.BusinessSuite.KnowledgeDesktop.ExplorerPlus), LayoutTypeEnum.ExplorerPlus },
            {typeof(Nortavex.Business.Common.Explorer.ExplorerItem), LayoutTypeEnum.ExplorerPlus },
            {typeof(OblaTec.BW2Browser.BusinessObjects.BrowseLayoutItem), LayoutTypeEnum.BrowseLayoutItem },
            {typeof(OblaTec.BusinessSuite.KnowledgeDesktop.ExplorerView), LayoutTypeEnum.ExplorerView },
            {typeof(OblaTec.BusinessSuite.KnowledgeDesktop.Explorer), LayoutTypeEnum.ExplorerView }
        };

        /// <summary>
        /// Dictionary.Add throws when the type is already registered.
        /// </summary>
        public static void RegisterCustomLayoutType(Type type, LayoutTypeEnum layoutType)
        {
            layoutTypes.Add(type, layoutType);
        }
    }
#pragma warning restore CL
}
