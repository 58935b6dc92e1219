using DevExpress.XtraGrid.Columns;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.MenuActions;
using Nortavex.Controls.MenuActions.MenuItem;
using DevExpress.Utils;
using DevExpress.XtraBars;
using DevExpress.XtraEditors;
using DevExpress.XtraGrid;
using DevExpress.XtraGrid.Views.Tile;
using Nortavex.ObjectModel;
using Microsoft.VisualBasic;
using MenuItem = OblaTec.BW2Browser.Tools.MenuItem;
using ToolBar = OblaTec.BW2Browser.Controls.ToolBar;
using Control = OblaTec.BW2Browser.Forms.Control;

namespace Nortavex.Controls.Activities
{
    /// <summary>
    /// <c>MyTasksKanbanView</c> renders a Kanban-board style representation of the user's tasks (activities), grouped by status, with actions to add new tasks and open existing items.
    /// Implements <see cref="IMyTasksKanbanView"/> and integrates with the host (BW2 Browser) toolbar, search, filtering and action framework via <see cref="IMenuProvider"/>.
    /// It loads kanban groups and items from a viewmodel, supports drag & drop to update status, double-click to open items, and performs context-sensitive actions from the host menu.
    /// </summary>
    /// <remarks>
    /// <para>
    /// Usage patterns and caveats:
    /// - After constructing the control, call <see cref="Init(MyKanbanViewInfo)"/> before any other interaction. <see cref="Init(MyKanbanViewInfo)"/> wires the host, builds the UI and subscribes to <c>RefreshDataEvent</c>; the first data load happens when the control is loaded.
    /// - The control expects the host to supply an <see cref="IInteractiveContext"/> via <c>ContainerFactory</c> and a <see cref="OblaTec.BW2Browser.Controls.AnyWindowsFilterableControl"/> (usually passed via <see cref="MyKanbanViewInfo.Host"/>). The host provides filter SQL and interactive APIs used to fetch data and invoke platform actions.
    /// - All data access and navigation methods are implemented as delegates in <see cref="MyKanbanViewInfo"/> (for example <see cref="MyKanbanViewInfo.GetKanbanGroupsFunc"/>, <see cref="MyKanbanViewInfo.GetViewData"/>, <see cref="MyKanbanViewInfo.ItemStatusChangeFunc"/>, <see cref="MyKanbanViewInfo.OpenItemFunc"/>, <see cref="MyKanbanViewInfo.CreateAndGetItemFunc"/>, <see cref="MyKanbanViewInfo.InvokeAction"/> and <see cref="MyKanbanViewInfo.GetActionsObjectInfoFunc"/>). Ensure these delegates are set before calling <see cref="Init(MyKanbanViewInfo)"/>.
    /// - This control must run on the UI thread; it uses UI helpers (for example <c>ControlExtensions.SafeInvoke</c>) internally to marshal updates from background interactive calls.
    /// </remarks>
    public class MyTasksKanbanView : System.Windows.Forms.UserControl, IMyTasksKanbanView, IMenuProvider
    {
        /// <summary>Menu item representing the toolbar Refresh button for the view.</summary>
        private MenuItem refreshMenuItem;
        /// <summary>Menu item hosting the text input used for free-text search within the board.</summary>
        private MenuItem searchTextControl;
        /// <summary>Host control that provides windowing, filters and menu integration for the view.</summary>
        private AnyWindowsFilterableControl hostControl;
        /// <summary>Identifier of the item currently selected in the board (used when resolving context actions).</summary>
        private ItemUniqueId selectedItem;
        /// <summary>List of groups/statuses describing rows (kanban columns) returned by the viewmodel.</summary>
        private List<KanbanGroupInfo> groupsInfo = new System.Collections.Generic.List<KanbanGroupInfo>();
        /// <summary>Helper that runs code as an interactive user and exposes UI primitives (errors, dialogs, session state).</summary>
        private IInteractiveContext context = null;
        /// <summary>Control configuration and delegates supplied by the viewmodel (callbacks, images, labels and context references).</summary>
        private MyKanbanViewInfo info;
        /// <summary>Number of additional cards shown in a group each time the user clicks "Show more".</summary>
        private const int increaseVisibleCardOn = 100;
        /// <summary>Current free-text filter applied to the data when loading items for the board.</summary>
        private string currentFilterText = string.Empty;

        private System.ComponentModel.IContainer components;
        private DevExpress.XtraGrid.GridControl kanbanGridControl;
        private DevExpress.XtraGrid.Views.Tile.TileView kanbanView;
        private TileViewColumn colStatus;
        private TileViewColumn colSubject;
        private TileViewColumn colStart;
        private TileViewColumn colEnd;
        private TileViewColumn colItemId;
        private TileViewColumn colStatusId;
        private TileViewColumn colRemarks;
        private TileViewColumn colUserName;

        /// <summary>Toolbar instance wired into the host; exposes actions like Refresh and search controls.</summary>
        public ToolBar ToolBar { get; private set; }
        /// <summary>True while UI updates are running; prevents reentrant events (selection handling, etc.) during programmatic modifications.</summary>
        private bool IsUpdating { get; set; } = false;

        /// <summary>
        /// Initializes a new instance of the <see cref="MyTasksKanbanView"/> class which hosts a Kanban-style
        /// view for the user's tasks. All wiring (host integration, UI creation and event subscription) requires an explicit
        /// call to <see cref="MyTasksKanbanView.Init(MyKanbanViewInfo)"/> before calling other methods.
        /// </summary>
        public MyTasksKanbanView()
        {
        }

        /// <summary>
        /// Initializes the Kanban view: wires the host control, builds the UI and the toolbar and subscribes to data refresh requests.
        /// </summary>
        /// <remarks>
        /// <para>This method must be called before other operations and from the UI thread.</para>
        /// <list type="bullet">
        /// <item>
        /// <description><b>Host control:</b> the first <see cref="OblaTec.BW2Browser.Controls.AnyWindowsFilterableControl"/> of <see cref="MyKanbanViewInfo.Host"/> is taken; its <c>SelectedFilterChanged</c> and <c>MenuItemClickInternal</c> events are subscribed and the view sets itself as the control inside the host.</description>
        /// </item>
        /// <item>
        /// <description><b>Data loading:</b> the kanban groups and items are loaded when the control raises its <c>Load</c> event, and again whenever <see cref="MyKanbanViewInfo.RefreshDataEvent"/> is raised.</description>
        /// </item>
        /// </list>
        /// </remarks>
        /// <param name="info">Configuration and callbacks required by the Kanban view: the host, the delegates used to fetch, create, open and update items, images and display texts.</param>
        public void Init(MyKanbanViewInfo info)
        {
            this.info = info;
            // Init needs the host to contain an AnyWindowsFilterableControl; the next line
            // dereferences the result of FirstOrDefault.
            this.hostControl = info.Host.GetControls().OfType<AnyWindowsFilterableControl>().FirstOrDefault();
            hostControl.Name = "KanbanViewControl";
            this.hostControl.SelectedFilterChanged += HostControl_SelectedFilterChanged;
            this.hostControl.MenuItemClickInternal += HostControl_MenuItemClickInternal;
            hostControl.SetControl(this);
            this.Name = info.ControlName;
            // The interactive context must be resolved before Load fires, because every data call
            // runs through it.
            this.context = ContainerFactory.GetItem<Nortavex.BW2Client.Extensions.IInteractiveContext>(null);

            // Load is subscribed here, before InitializeComponent, so the first load happens when
            // the control is loaded rather than during Init.
            Load += MyTasksKanbanView_Load;

            // InitializeComponent must run before InitColumns and InitTileIcons, which use the
            // columns and tile elements it creates.
            InitializeComponent();
            InitColumns();
            InitTileIcons();
            // Add any initialization after the InitializeComponent() call.

            InitTooBar();
            ConfigureToolbar();


            // RefreshDataEvent is subscribed last, so a refresh cannot run before the toolbar and
            // grid exist.
            this.info.RefreshDataEvent += Info_RefreshDataEvent;
        }

        /// <summary>
        /// Handles the Load event of the control: loads the Kanban groups and then the board data.
        /// </summary>
        /// <param name="sender">The object that raised the event.</param>
        /// <param name="e">Event data for the Load event.</param>
        private async void MyTasksKanbanView_Load(object sender, System.EventArgs e)
        {
            // The groups must be loaded before the data, because LoadData passes groupsInfo to
            // GetViewData and DataPostProcessing walks it.
            await UpdateKanbanGroups();
            await LoadData();
        }

        /// <summary>
        /// Handles the info refresh event and reloads the board data.
        /// </summary>
        private async void Info_RefreshDataEvent()
        {
            await LoadData();
        }

        /// <summary>
        /// Loads the board items from the data source, applies the group limits, binds them to the grid and restores the focused item.
        /// The Refresh button is disabled while loading.
        /// </summary>
        private async System.Threading.Tasks.Task LoadData()
        {
            // Refresh is disabled for the whole load so a second click cannot start an overlapping
            // reload.
            this.refreshMenuItem.Enabled = false;
            await context.ExecuteAsInteractiveAsync(async i =>
            {
                var newsDataSource = await info.GetViewData(i, groupsInfo, currentFilterText, hostControl.FilterSQL);
                DataPostProcessing(newsDataSource, groupsInfo);
                this.SetDataSource(newsDataSource);

                // The focus is restored by id after rebinding because the row handles of the old
                // data source no longer apply.
                if (!selectedItem.IsEmpty)
                {
                    SetFocusedItem(selectedItem);
                }
                else
                {
                    ResetFocusedItem();
                }

            });
            // This line runs only after the interactive call returns, so the button stays disabled
            // while the data loads.
            this.refreshMenuItem.Enabled = true;
        }

        /// <summary>
        /// Handles changes to the host's selected filter and triggers a data reload.
        /// </summary>
        private async void HostControl_SelectedFilterChanged()
        {
            await LoadData();
        }

        /// <summary>
        /// Handles menu item click events raised by the host control.
        /// This handler inspects the clicked menu's full key (split by "."), and
        /// when the second segment corresponds to the "object actions" group it dispatches the action identified by <see cref="MenuItem.Key"/>.
        /// </summary>
        /// <param name="sender">The <see cref="MenuItem"/> that was clicked; used to obtain <see cref="MenuItem.FullKey"/> (dot-separated namespace) and the short <see cref="MenuItem.Key"/>.</param>
        /// <param name="Button">The mouse button that triggered the click.</param>
        private void HostControl_MenuItemClickInternal(MenuItem sender, MouseButtons Button)
        {
            // Menu keys are dot-separated; only entries whose second segment is "objectactions"
            // (compared case-insensitively) are dispatched as object actions.
            string[] tmpKeys = Strings.Split(sender.FullKey, ".");
            // GetUpperBound(0) >= 1 ensures at least two segments exist before index 1 is read.
            if (tmpKeys.GetUpperBound(0) >= 1 && string.Equals(tmpKeys[1], "objectactions", StringComparison.InvariantCultureIgnoreCase))
            {
                // Only the short key of the entry is passed on, and it is used as the action name.
                this.SelectedMenuAction(sender.Key);
            }
        }

        /// <summary>
        /// Assigns the attachment, comment and related activity images supplied by the view info to the matching elements of the tile template.
        /// </summary>
        private void InitTileIcons()
        {
            foreach (TileViewItemElement tvItem in this.kanbanView.TileTemplate)
            {
                switch (tvItem.Name)
                {
                    case "colAttachmentExists":
                        tvItem.Image = this.info.AttachmentImage;
                        break;
                    case "colIsCommented":
                        tvItem.Image = this.info.ComentedImage;
                        break;
                    case "colRelatedActiv":
                        tvItem.Image = this.info.ActivitiesImage;
                        break;
                }
            }
        }

        /// <summary>
        /// Sets the captions of the subject, start and end columns from the view info.
        /// </summary>
        private void InitColumns()
        {
            this.colSubject.Caption = this.info.ColumnCaptionForSubject;
            this.colStart.Caption = this.info.ColumnCaptionForStart;
            this.colEnd.Caption = this.info.ColumnCaptionForEnd;
        }

        /// <summary>
        /// Sets the grid's data source to the supplied items while suppressing selection handling.
        /// </summary>
        /// <param name="ds">Collection of <see cref="MyKanbanActivityItemInfo"/> instances to bind to the grid.</param>
        private void SetDataSource(List<MyKanbanActivityItemInfo> ds)
        {
            this.kanbanGridControl.BeginUpdate();
            try
            {
                // IsUpdating makes kanbanView_FocusedRowChanged ignore the focus changes caused by
                // rebinding, so selectedItem keeps the item to restore.
                this.IsUpdating = true;
                kanbanGridControl.DataSource = ds;
            }
            finally
            {
                // This is reset in finally so that a failed bind does not leave focus handling
                // switched off for good.
                this.IsUpdating = false;
                this.kanbanGridControl.EndUpdate();
            }
        }

        /// <summary>
        /// Changes the status of the dropped item to the status of the group it was dropped on.
        /// </summary>
        /// <param name="sender">The tile view that received the drop.</param>
        /// <param name="e">The drop event data; provides the target group value.</param>
        private async void kanbanView_ItemDrop(object sender, ItemDropEventArgs e)
        {
            if (info.ItemStatusChangeFunc != null)
            {
                // The dropped card is taken from the focused row, so focus must be on the dragged
                // card when the drop happens.
                var field = (sender as TileView).GetFocusedRow() as MyKanbanActivityItemInfo;

                await context.ExecuteAsInteractiveAsync(async i =>
                {
                    // The target status is the group value of the column the card was dropped on,
                    // converted to Int64 to match StatusId.
                    await info.ItemStatusChangeFunc(i, field.ItemId, Convert.ToInt64(e.GroupColumnValue));
                });
            }
        }

        /// <summary>
        /// Handles the context button click for a Kanban group header and asks the host to create a new item
        /// through <see cref="MyKanbanViewInfo.AddNewFunc"/>, if set.
        /// </summary>
        /// <param name="sender">The view that raised the event.</param>
        /// <param name="e">Event data; provides the clicked button and the group value.</param>
        private void kanbanView_GroupHeaderContextButtonClick(object sender, GroupHeaderContextButtonClickEventArgs e)
        {
            info.AddNewFunc?.Invoke(e.Item.Name, Convert.ToInt64(e.GroupValue));
        }

        /// <summary>
        /// Formats the display text of group rows so that the group header shows the number of cards in the group.
        /// </summary>
        /// <param name="sender">The Kanban view instance that raised the event.</param>
        /// <param name="e">Event data containing the value and the writable DisplayText.</param>
        private void kanbanView_CustomColumnDisplayText(object sender, DevExpress.XtraGrid.Views.Base.CustomColumnDisplayTextEventArgs e)
        {
            // Kanban group rows show as one full row in control with count as text
            if (e.IsForGroupRow)
            {
                var srcView = kanbanView;
                // The group row value is the StatusId, so the KanbanGroup whose GroupValue matches
                // it is looked up here.
                var group = srcView.GetKanbanGroupByValue(e.Value);
                var count = srcView.GetChildRowCount(group);
                // The singular text is used only for exactly one card; zero and larger counts use
                // the plural text.
                var text = count == 1 ? info.CardsOneText : info.CardsManyText;
                // The caption uses the view's HTML-like tags: a line break, then a smaller,
                // right-aligned count.
                e.DisplayText = $"{e.DisplayText}<br><size=-2><r>{count}{text}";
            }
        }

        /// <summary>
        /// Clears the currently focused Kanban card by moving the focus to an invalid row.
        /// </summary>
        private void ResetFocusedItem()
        {
            this.kanbanView.FocusInvalidRow();
        }

        /// <summary>
        /// Sets the focused item in the view by locating and focusing the data row that matches the given unique item identifier.
        /// If the item is not found, the focus is moved to an invalid row.
        /// </summary>
        /// <param name="itemUniqueId">The unique identifier of the item to focus; identifies the target row in the view's data source.</param>
        private void SetFocusedItem(ItemUniqueId itemUniqueId)
        {
            this.kanbanView.ClearSelection();
            // Focus can only be restored when the data source is a List<MyKanbanActivityItemInfo>;
            // with any other source, or an empty id, only the selection is cleared.
            var items = this.kanbanView.DataSource as List<MyKanbanActivityItemInfo>;

            if (items!=null && !itemUniqueId.IsEmpty)
            {
                var aux = items.Where(f=>f.ItemId == itemUniqueId).FirstOrDefault();
                if (aux == null)
                {
                    // When the selected card is not in the new data, for example after a status
                    // change hid it, focus is cleared instead.
                    this.kanbanView.FocusInvalidRow();
                    return;
                }
                var auxIndex = items.IndexOf(aux);
                if (auxIndex == -1)
                {
                    this.kanbanView.FocusInvalidRow();
                    return;
                }

                // The list index is turned into a row handle because grouping and sorting by
                // status change the visual order.
                var rowHandle = this.kanbanView.GetRowHandle(auxIndex);
                this.kanbanView.SelectRow(rowHandle);
                this.kanbanView.FocusedRowHandle = rowHandle;
            }
        }

        /// <summary>
        /// Rebuilds the Kanban (Tile) view groups from the provided mapping of group id → group name.
        /// Creates a new <see cref="DevExpress.XtraGrid.Views.Tile.KanbanGroup"/> for each entry with a hidden footer button captioned with the host-specified "show more" text, then replaces the view's groups with them.
        /// </summary>
        /// <param name="groupInfoList">Dictionary of group item id (key) to group name (value). Each id becomes the group's value and the name becomes the displayed caption.</param>
        private void UpdateKanbanGroups(IDictionary<long, string> groupInfoList)
        {
            List<KanbanGroup> groups = new List<KanbanGroup>();
            foreach (var groupItem in groupInfoList)
            {
                // The caption falls back to an empty string for a null status name; the Name still
                // uses the raw value.
                var kGroup = new KanbanGroup
                {
                    Name = "kGroup" + groupItem.Value,
                    GroupValue = groupItem.Key,
                    Caption = groupItem.Value ?? ""
                };

                var groupOptions = kGroup.FooterButton;
                // Every footer starts hidden; DataPostProcessing shows it only for groups that
                // have more cards than their limit.
                groupOptions.Visible = DefaultBoolean.False;
                groupOptions.Text = info.ShowMoreButtonCaption;

                groups.Add(kGroup);
            }

            // The old groups are removed before the new ones are added, so groups from an earlier
            // load do not stay on the board.
            this.kanbanView.OptionsKanban.Groups.Clear();
            foreach(var group in groups.ToArray())
            {
                this.kanbanView.OptionsKanban.Groups.Add(group);
            }
        }

        /// <summary>
        /// Customizes per-item rendering in the tile view by mapping model values to visual settings.
        /// Sets text, colors and the visibility of indicator icons depending on item fields.
        /// </summary>
        /// <param name="sender">The tile view that raised the event.</param>
        /// <param name="e">Event data containing the row handle and the tile item whose elements are customized.</param>
        private void kanbanView_ItemCustomize(object sender, TileViewItemCustomizeEventArgs e)
        {
            // The element switch below dereferences itm without a null check, so every customized
            // row must be a MyKanbanActivityItemInfo.
            var itm = kanbanView.GetRow(e.RowHandle) as MyKanbanActivityItemInfo;

            foreach (TileViewItemElement tvItem in e.Item.Elements)
            {                
                switch (tvItem.Name)
                {                    
                    case nameof(this.colSubject):
                        // This wraps the bound subject in bold tags, which relies on HTML
                        // formatting being enabled for tile text.
                        tvItem.Text = $"<b>{tvItem.Text}</b>";
                        break;
                    case "colTypeIndicator":
                        // Card type is told by the item GUID. An item matching neither GUID keeps
                        // the template colour set in InitializeComponent.
                        if (itm.ItemId.Guid == info.TaskGuid)
                        {
                            tvItem.Appearance.Normal.BackColor = info.TaskColor;
                        }
                        if (itm.ItemId.Guid == info.CallGuid)
                        {
                            tvItem.Appearance.Normal.BackColor = info.CallColor;
                        }
                        break;
                    case "colAttachmentExists":
                        tvItem.ImageVisible = itm.HasAttachments;
                        break;
                    case "colRelatedActiv":
                        tvItem.ImageVisible = itm.HasActivity;
                        break;
                    case "colIsCommented":
                        tvItem.ImageVisible = itm.HasComments;
                        break;
                    case "colCommentsPreview":
                        tvItem.Text = itm.Remarks;
                        break;
                    case "colUserAvatar":
                        tvItem.Image = itm.UserAvatar;
                        break;
                    case nameof(this.colUserName):
                        tvItem.Text = itm.UserName;
                        break;
                    case nameof(this.colEnd):
                        // A missing end date shows as empty text instead of the formatted null
                        // value.
                        if (itm.End == null)
                        {
                            tvItem.Text = "";
                        }
                        break;
                }
            }
        }

        /// <summary>
        /// Handles double-click on a Kanban tile and opens the focused item through <see cref="MyKanbanViewInfo.OpenItemFunc"/>.
        /// </summary>
        /// <param name="sender">The TileView that raised the event; used to retrieve the focused row/item.</param>
        /// <param name="e">Information about the tile click event.</param>
        private async void kanbanView_ItemDoubleClick(object sender, DevExpress.XtraGrid.Views.Tile.TileViewItemClickEventArgs e)
        {
            if (info.OpenItemFunc != null)
            {
                var field = (sender as TileView).GetFocusedRow() as MyKanbanActivityItemInfo;

                await context.ExecuteAsInteractiveAsync(async i =>
                {
                    await info.OpenItemFunc(i, field.ItemId);
                });
            }
        }

        /// <summary>
        /// Handles focus change events for the Kanban view: stores the newly focused item (or an empty id)
        /// and raises <see cref="MenuChanged"/> so the host can rebuild its menus. Ignored while the data source is being updated.
        /// </summary>
        /// <param name="sender">The TileView whose focused row changed.</param>
        /// <param name="e">Event data containing the previous and current focused row handles.</param>
        private void kanbanView_FocusedRowChanged(object sender, DevExpress.XtraGrid.Views.Base.FocusedRowChangedEventArgs e)
        {
            // Focus changes made while the data source is being replaced are not treated as user
            // selection.
            if (!IsUpdating)
            {
                var field = (sender as TileView).GetFocusedRow() as MyKanbanActivityItemInfo;
                // With no focused card, selectedItem becomes the default id, which GetMenus treats
                // as "no selection" (Id 0).
                selectedItem = field?.ItemId ?? default(ItemUniqueId);

                // The host is passed as sender so it rebuilds its menus for the new selection.
                MenuChanged?.Invoke(hostControl, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Applies the given text as the find filter of the Kanban view.
        /// </summary>
        /// <param name="searhText">Text to search for. An empty string clears the find filter.</param>
        private void ApplyFilter(string searhText)
        {
            this.kanbanView.ApplyFindFilter(searhText);
        }

        /// <summary>
        /// Handles the Kanban group's footer button click by expanding the clicked group's visible items.
        /// Locates the matching KanbanGroupInfo for the clicked group value, increments its visible item count by <see cref="increaseVisibleCardOn"/>, and reloads the view data.
        /// </summary>
        /// <param name="sender">The object that raised the event.</param>
        /// <param name="e">Event data containing the clicked group value used to identify the group.</param>
        private async void kanbanView_GroupFooterButtonClick(object sender, DevExpress.XtraGrid.Views.Tile.GroupFooterButtonClickEventArgs e)
        {
            await context.ExecuteAsInteractiveAsync(async i => 
            {
                // The clicked group's limit grows by increaseVisibleCardOn (for example from 100
                // to 200), and the full board is then reloaded with the new limits.
                var group = groupsInfo.FirstOrDefault(o => o.StatusId == Convert.ToInt64(e.GroupValue));
                if (group != null)
                {
                    // The limit lives in groupsInfo, so it is kept across reloads until
                    // UpdateKanbanGroups replaces the list.
                    group.ShowInGroupItems += increaseVisibleCardOn;
                }

                await LoadData();
            });
        }

        /// <summary>
        /// Shows or hides the footer ("Show more") button of each group.
        /// </summary>
        /// <param name="groupInfo">A dictionary of group values mapped to whether the group's footer button should be shown (true) or hidden (false).</param>
        /// <exception cref="System.NullReferenceException">Thrown when <paramref name="groupInfo"/> is null.</exception>
        public void ProcessGroupsFooter(Dictionary<long, bool> groupInfo)
        {
            foreach (var gr in groupInfo)
            {
                // GetKanbanGroupByValue is dereferenced directly, so every key must match a group
                // built by UpdateKanbanGroups.
                kanbanView.GetKanbanGroupByValue(gr.Key).FooterButton.Visible = gr.Value ? DefaultBoolean.True : DefaultBoolean.False;
            }
        }

        /// <summary>
        /// Raised before a tile drag operation begins; cancels the drag and shows the message when the permission check for the item fails.
        /// </summary>
        /// <param name="sender">The TileView control instance that initiated the drag.</param>
        /// <param name="e">Event data; Cancel is set to true when the current user lacks the required permissions for the dragged tile.</param>
        private void kanbanView_BeforeItemDrag(object sender, BeforeItemDragEventArgs e)
        {
            // The permission check runs synchronously because e.Cancel must be set before the drag
            // starts.
            context.ExecuteAsInteractive(i => 
            {
                var field = (sender as TileView).GetRow(e.RowHandle) as MyKanbanActivityItemInfo;

                // A null or empty message means the drag is allowed; a missing delegate also
                // allows it.
                var mess = info.CheckPermissionsByItemUniqueIdFunc?.Invoke(i, field.ItemId);
                if (!string.IsNullOrEmpty(mess))
                {
                    e.Cancel = true;
                    i.ShowInformation(new ShowInformationInfo() { Message=mess});
                    return;
                }
            });
            
        }

        /// <summary>
        /// Performs post-processing on the loaded Kanban data: for every group holding more items than its configured limit,
        /// the last item of that group is removed and the group's "Show more" footer button is shown.
        /// </summary>
        /// <param name="model">The loaded Kanban items.</param>
        /// <param name="kanbanGroupInfos">Group metadata holding the number of items to show per group.</param>
        private void DataPostProcessing(List<MyKanbanActivityItemInfo> model, List<KanbanGroupInfo> kanbanGroupInfos)
        {
            // With no items the footers are left as they were and nothing is removed.
            if (!model.Any())
                return;

            var groupsFooter = new Dictionary<long, bool>();
            // This counts cards per status before any removal, so the comparison below uses the
            // full loaded count.
            var aux = model.GroupBy(g => g.StatusId).Select(s => new { Key = s.Key, RecordCount = s.Count() }).ToDictionary(d => d.Key, v => v.RecordCount);

            foreach (var groupItem in kanbanGroupInfos)
            {
                // Every known group starts with its footer hidden, so groups without loaded cards
                // also lose a button left over from an earlier load.
                groupsFooter.Add(groupItem.StatusId, false);
                if (aux.ContainsKey(groupItem.StatusId))
                {
                    // The comparison is strict, so a group holding exactly ShowInGroupItems cards
                    // gets no "Show more" button.
                    var shouldShowMore = aux[groupItem.StatusId] > groupItem.ShowInGroupItems ? true : false;
                    groupsFooter[groupItem.StatusId] = shouldShowMore;
                    if (shouldShowMore)
                    {
                        // Only one card is removed per group, the last one of that status in list
                        // order. Example: with ShowInGroupItems = 100 and 101 loaded cards, 100
                        // are shown and the footer button appears.
                        model.Remove(model.Where(s => s.StatusId == groupItem.StatusId).Last());
                    }
                }
            }

            // This requires each group's StatusId to exist as a KanbanGroup value in the view;
            // UpdateKanbanGroups must therefore have run first.
            ProcessGroupsFooter(groupsFooter);
        }

        #region ToolBar Related methods

        /// <summary>
        /// Initializes the toolbar for the Kanban view, including Refresh and Search buttons and the search text input.
        /// Refresh reloads the current kanban data; Search applies the current filter to the grid.
        /// </summary>
        private void InitTooBar()
        {
            this.ToolBar = this.hostControl.ToolBar;
            this.ToolBar.Resize += ToolbarOnResize;
            var allControls = this.ToolBar.MenuItem;

            refreshMenuItem = allControls.Add("Refresh", "Refresh", "refresh");
            // Refresh reloads only the data; the groups are not fetched again.
            refreshMenuItem.OnClick += async (s, e) => await LoadData();

            int newCellCell = this.ToolBar.AddCell();
            this.ToolBar.Add(refreshMenuItem, Cell: newCellCell);

            var searchMenuItem = allControls.Add("RefreshSearch", "GridRefreshSearch", "search", "GridRefreshSearch");
            searchMenuItem.OnClick += this.SBtn_OnClick;
            // The input is 150 wide; its Text changes are handled through PropertyChanged.
            this.searchTextControl = allControls.AddInput("SearchText", 150, "SearchFor", "", "TTTGridSearchText");
            this.searchTextControl.PropertyChanged += this.SearchTextControl_PropertyChanged; ;

            newCellCell = this.ToolBar.AddCell();
            this.ToolBar.Add(searchMenuItem, Cell: newCellCell);

            newCellCell = this.ToolBar.AddCell();
            this.ToolBar.Add(this.searchTextControl, Cell: newCellCell);
        }

        /// <summary>
        /// Handles resizing of the toolbar and refreshes the layout of the host control while the toolbar is visible.
        /// </summary>
        /// <param name="sender">The toolbar whose size changed.</param>
        /// <param name="position">The position of the toolbar.</param>
        /// <param name="size">The size of the toolbar.</param>
        private void ToolbarOnResize(Control sender, ref System.Drawing.Point position, ref System.Drawing.Size size)
        {
            // A hidden toolbar causes no relayout.
            if (!this.ToolBar.Visible)
                return;
            this.OnResizeFix();
            this.hostControl.InvalidateDisplay();
        }

        /// <summary>
        /// Applies layout fixes after a resize operation by reapplying the current position and size of the host control.
        /// </summary>
        private void OnResizeFix()
        {
            var pos = this.hostControl.Position;
            var size = this.hostControl.Size;
            // Setting the current position and size back on the host forces it to lay itself out
            // again after the toolbar resizes.
            this.hostControl.Position = pos;
            this.hostControl.Size = size;
        }

        /// <summary>
        /// Handles changes to the search text menu item and updates the view's free‑text filter accordingly.
        /// </summary>
        /// <param name="sender">The menu item that raised the event; used to read the updated search text.</param>
        /// <param name="PropertyName">The name of the menu item property that changed (only <c>Text</c> is handled).</param>
        private void SearchTextControl_PropertyChanged(MenuItem sender, string PropertyName)
        {
            if (PropertyName == nameof(InputMenuItem.Text))
            {
                // The cleaned text is kept for the next LoadData and is also applied at once as
                // the grid's find filter.
                this.currentFilterText = this.SearchTextCleanUp((sender as InputMenuItem).Text);
                // The selection is cleared and the menus refreshed, because the previously
                // selected card may be filtered out.
                this.selectedItem = new ItemUniqueId();
                MenuChanged?.Invoke(hostControl, EventArgs.Empty);
                ApplyFilter(currentFilterText);
                this.ResetFocusedItem();
            }
        }

        /// <summary>
        /// Normalizes user-provided search text by trimming whitespace and escaping characters that conflict with the query language.
        /// </summary>
        /// <param name="sourceText">The raw user input text to normalize.</param>
        /// <returns>A sanitized string ready for use in search queries.</returns>
        private string SearchTextCleanUp(string sourceText)
        {
            // Single quotes are doubled and "*" becomes "%". Example: " O'Neil* " gives
            // "O''Neil%".
            return sourceText
                .Trim()
                .Replace("'", "''")
                .Replace("*", "%");
        }

        /// <summary>
        /// Handles the click of the Search button. Reads the current text from the SearchText input control and applies it as a filter to the Kanban view. If the input is empty the call clears the filter.
        /// </summary>
        /// <param name="sender">The menu item that raised the click; provides access to the SearchText input control.</param>
        /// <param name="Button">The mouse button that triggered the click.</param>
        /// <remarks>
        /// Before applying the filter the input text is sanitized.
        /// </remarks>
        private void SBtn_OnClick(MenuItem sender, MouseButtons Button)
        {
            // The Search button reads the input from its parent menu by the "SearchText" key, so
            // that key must match the input added in InitTooBar.
            var sourceText = SearchTextCleanUp((sender.Parent.get_Item("SearchText") as InputMenuItem).Text);
            ApplyFilter(sourceText);
        }



        #endregion ToolBar Related methods

        #region Menu/Action Related methods

        /// <summary>
        /// Populates the host's object action menu for the specified item.
        /// </summary>
        /// <param name="item">The item unique identifier for which to populate the menu.</param>
        public void FillActions(ItemUniqueId item)
        {
            ClearActions();
            ActionsObjectInfo actionsObjectInfo = null;

            // The delegate may return null; in that case the cleared menu stays empty.
            context.ExecuteAsInteractive(i => actionsObjectInfo = info.GetActionsObjectInfoFunc(i, item));

            if (actionsObjectInfo != null)
            {
                this.AddObjectActions(actionsObjectInfo);
            }
        }

        /// <summary>
        /// Clears the object action menu items from the host control.
        /// </summary>
        private void ClearActions()
        {
            // GetOrAddByKey creates the ObjectActions node if it is missing, so clearing always
            // has a target.
            hostControl.MenuItem.GetOrAddByKey("ObjectActions", "KanbanObjectActions").Clear();
        }

        /// <summary>
        /// Adds object action menu entries for a business object to the host's context menu.
        /// </summary>
        /// <param name="actionsObjectInfo">The metadata object describing the item and its actions.</param>
        /// <remarks>
        /// <para>
        /// A <c>GetObjectActions</c> control event is raised first; when a handler marks it as handled, the actions it supplies are added
        /// (unless suppressed) and the method returns. Otherwise the item is opened from the cache, its actions are added through
        /// <c>BusinessObjects.ObjectActions.AddObjectActions</c> and the item is closed again; errors in this step are ignored.
        /// </para>
        /// </remarks>
        /// <exception cref="ArgumentNullException">Thrown when <paramref name="actionsObjectInfo"/> is <c>null</c>.</exception>
        private void AddObjectActions(ActionsObjectInfo actionsObjectInfo)
        {
            if (actionsObjectInfo is null)
            {
                throw new ArgumentNullException("businessObjectInfo");
            }

            var mi = hostControl.MenuItem.GetOrAddByKey("ObjectActions", "KanbanObjectActions");

            bool shouldReturn = false;
            context.ExecuteAsInteractive(i => 
            {
                var e = new GetObjectActions() { ItemId = actionsObjectInfo.ItemId };
                // A handler of the control event can supply or suppress the actions; the cache
                // lookup below runs only when no handler marks the event as handled.
                hostControl.Container.RaiseControlEvent(hostControl, e);
                if (e.Handled)
                {
                    // A handled event that suppresses actions leaves the menu empty and still
                    // skips the cache lookup.
                    if (!e.SuppessActions)
                    {
                        ObjectActions.AddObjectActions(hostControl.Container.BusinessItem, actionsObjectInfo.BusinessObjectInfo, actionsObjectInfo.ItemId, mi, e.Items ?? new Hashtable(), new ObjectActions.ObjectActionsRequestContext(false, false, false), this);
                    }
                    shouldReturn = true;
                }
            });
            if (shouldReturn)
                return;

            BusinessItem m_bi = null;
            try
            {
                // The item is opened from the cache only to build its actions and is always closed
                // in finally.
                m_bi = hostControl.Container.BusinessItem.OpenItem(actionsObjectInfo.ItemId, BusinessItem.OpenStyle.Normal);
                ObjectActions.AddObjectActions(m_bi, actionsObjectInfo.BusinessObjectInfo, actionsObjectInfo.ItemId, mi, new Hashtable(), new ObjectActions.ObjectActionsRequestContext(false, false, false), this);
            }
            catch
            {
                // ignore.
            }
            finally
            {
                if (m_bi != null)
                {
                    m_bi.Close();
                }
            }
        }

        /// <summary>
        /// Handles a menu action selected in the host's context menu and invokes the corresponding action for the current kanban item.
        /// Nothing happens when no item is selected.
        /// </summary>
        /// <param name="name">The name of the action to invoke.</param>
        private void SelectedMenuAction(string name)
        {
            context.ExecuteAsInteractive(i => 
            {
                // Actions are ignored when no card is selected, since there is no item to relate
                // them to.
                if (this.selectedItem.IsEmpty) 
                    return;

                var actionCallerInfo = new ActionCallerInfo
                {
                    ActionName = name,
                    CallingObject = this
                };

                // The related item needs both the numeric id and the portal item id resolved from
                // the selected item's GUID.
                actionCallerInfo.SetRelatedItem(selectedItem.Id, hostControl.Container.ControlDataProvider.Portal.GetItemIDbyGUID(selectedItem.Guid));
                
                DoAction(selectedItem.Id, name, actionCallerInfo);

                // RaiseActionDone is called after DoAction returns, so listeners run after the
                // delegate has completed.
                actionCallerInfo.RaiseActionDone();
            });
        }

        /// <summary>
        /// Invokes the action <paramref name="actionName"/> for the provided item identifier through <see cref="MyKanbanViewInfo.InvokeAction"/>.
        /// </summary>
        /// <param name="id">The identifier of the item on which the action should be executed.</param>
        /// <param name="actionName">The action name to dispatch.</param>
        /// <param name="actionCallerInfo">Contextual information about who requested the action.</param>
        /// <param name="invokingMultiple">Indicates whether the action is executed as part of a multi-action invocation.</param>
        private void DoAction(long id, string actionName, ActionCallerInfo actionCallerInfo, bool invokingMultiple = false)
        {            
            context.ExecuteAsInteractive(i => this.info.InvokeAction(i, actionName, id, actionCallerInfo));            
        }

        /// <summary>
        /// Loads kanban group metadata and rebuilds the view's groups on the UI thread.
        /// </summary>
        private async System.Threading.Tasks.Task UpdateKanbanGroups()
        {
            // The list is cleared before the call and then replaced by the delegate's result, so
            // if the delegate fails the board has no groups.
            groupsInfo.Clear();
            await context.ExecuteAsInteractiveAsync(async i =>
            {
                var groups = await info.GetKanbanGroupsFunc(i);
                // The result is cast with "as", so a collection that is not a
                // List<KanbanGroupInfo> leaves groupsInfo null and the ToDictionary call below
                // throws.
                groupsInfo = groups as List<KanbanGroupInfo>;
            });

            // The group rebuild runs through SafeInvoke, so it lands on the UI thread even when
            // the interactive call resumes elsewhere.
            this.SafeInvoke(c =>
            {
                // StatusId becomes the dictionary key, so two groups with the same StatusId make
                // ToDictionary throw.
                UpdateKanbanGroups(groupsInfo.ToDictionary(row => row.StatusId, row => row.StatusName));
            }, true);
        }
        #endregion Menu/Action Related methods

        /// <summary>
        /// Releases the resources used by the control.
        /// </summary>
        /// <param name="disposing">True to release managed resources.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            DevExpress.Utils.SimpleContextButton addTaskButton = new DevExpress.Utils.SimpleContextButton();
            DevExpress.Utils.SimpleContextButton addCallButton = new DevExpress.Utils.SimpleContextButton();
            DevExpress.XtraEditors.TableLayout.TableColumnDefinition tableColumnDefinition1 = new DevExpress.XtraEditors.TableLayout.TableColumnDefinition();
            DevExpress.XtraEditors.TableLayout.TableColumnDefinition tableColumnDefinition2 = new DevExpress.XtraEditors.TableLayout.TableColumnDefinition();
            DevExpress.XtraEditors.TableLayout.TableColumnDefinition tableColumnDefinition3 = new DevExpress.XtraEditors.TableLayout.TableColumnDefinition();
            DevExpress.XtraEditors.TableLayout.TableColumnDefinition tableColumnDefinition4 = new DevExpress.XtraEditors.TableLayout.TableColumnDefinition();
            DevExpress.XtraEditors.TableLayout.TableColumnDefinition tableColumnDefinition5 = new DevExpress.XtraEditors.TableLayout.TableColumnDefinition();
            DevExpress.XtraEditors.TableLayout.TableRowDefinition tableRowDefinition1 = new DevExpress.XtraEditors.TableLayout.TableRowDefinition();
            DevExpress.XtraEditors.TableLayout.TableRowDefinition tableRowDefinition2 = new DevExpress.XtraEditors.TableLayout.TableRowDefinition();
            DevExpress.XtraEditors.TableLayout.TableRowDefinition tableRowDefinition3 = new DevExpress.XtraEditors.TableLayout.TableRowDefinition();
            DevExpress.XtraEditors.TableLayout.TableRowDefinition tableRowDefinition4 = new DevExpress.XtraEditors.TableLayout.TableRowDefinition();
            DevExpress.XtraEditors.TableLayout.TableRowDefinition tableRowDefinition5 = new DevExpress.XtraEditors.TableLayout.TableRowDefinition();
            DevExpress.XtraEditors.TableLayout.TableRowDefinition tableRowDefinition6 = new DevExpress.XtraEditors.TableLayout.TableRowDefinition();
            DevExpress.XtraEditors.TableLayout.TableRowDefinition tableRowDefinition7 = new DevExpress.XtraEditors.TableLayout.TableRowDefinition();
            DevExpress.XtraEditors.TableLayout.TableRowDefinition tableRowDefinition8 = new DevExpress.XtraEditors.TableLayout.TableRowDefinition();
            DevExpress.XtraEditors.TableLayout.TableRowDefinition tableRowDefinition9 = new DevExpress.XtraEditors.TableLayout.TableRowDefinition();
            DevExpress.XtraEditors.TableLayout.TableSpan tableSpan1 = new DevExpress.XtraEditors.TableLayout.TableSpan();
            DevExpress.XtraEditors.TableLayout.TableSpan tableSpan2 = new DevExpress.XtraEditors.TableLayout.TableSpan();
            DevExpress.XtraEditors.TableLayout.TableSpan tableSpan3 = new DevExpress.XtraEditors.TableLayout.TableSpan();
            DevExpress.XtraEditors.TableLayout.TableSpan tableSpan4 = new DevExpress.XtraEditors.TableLayout.TableSpan();
            DevExpress.XtraGrid.Views.Tile.TileViewItemElement subjectElement = new DevExpress.XtraGrid.Views.Tile.TileViewItemElement();
            DevExpress.XtraGrid.Views.Tile.TileViewItemElement endElement = new DevExpress.XtraGrid.Views.Tile.TileViewItemElement();
            DevExpress.XtraGrid.Views.Tile.TileViewItemElement typeIndicatorElement = new DevExpress.XtraGrid.Views.Tile.TileViewItemElement();
            DevExpress.XtraGrid.Views.Tile.TileViewItemElement attachmentElement = new DevExpress.XtraGrid.Views.Tile.TileViewItemElement();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(MyTasksKanbanView));
            DevExpress.XtraGrid.Views.Tile.TileViewItemElement relatedActivElement = new DevExpress.XtraGrid.Views.Tile.TileViewItemElement();
            DevExpress.XtraGrid.Views.Tile.TileViewItemElement remarksElement = new DevExpress.XtraGrid.Views.Tile.TileViewItemElement();
            DevExpress.XtraGrid.Views.Tile.TileViewItemElement commentedElement = new DevExpress.XtraGrid.Views.Tile.TileViewItemElement();
            DevExpress.XtraGrid.Views.Tile.TileViewItemElement userAvatarElement = new DevExpress.XtraGrid.Views.Tile.TileViewItemElement();
            DevExpress.XtraGrid.Views.Tile.TileViewItemElement userNameElement = new DevExpress.XtraGrid.Views.Tile.TileViewItemElement();
            this.colSubject = new DevExpress.XtraGrid.Columns.TileViewColumn();
            this.colEnd = new DevExpress.XtraGrid.Columns.TileViewColumn();
            this.colRemarks = new DevExpress.XtraGrid.Columns.TileViewColumn();
            this.colUserName = new DevExpress.XtraGrid.Columns.TileViewColumn();
            this.colStart = new DevExpress.XtraGrid.Columns.TileViewColumn();
            this.kanbanGridControl = new DevExpress.XtraGrid.GridControl();
            this.kanbanView = new DevExpress.XtraGrid.Views.Tile.TileView();
            this.colStatus = new DevExpress.XtraGrid.Columns.TileViewColumn();
            this.colItemId = new DevExpress.XtraGrid.Columns.TileViewColumn();
            this.colStatusId = new DevExpress.XtraGrid.Columns.TileViewColumn();
            ((System.ComponentModel.ISupportInitialize)(this.kanbanGridControl)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.kanbanView)).BeginInit();
            this.SuspendLayout();
            // 
            // colSubject
            // 
            this.colSubject.Caption = "Subject";
            this.colSubject.FieldName = "Subject";
            this.colSubject.Name = "colSubject";
            this.colSubject.Visible = true;
            this.colSubject.VisibleIndex = 3;
            // 
            // colEnd
            // 
            this.colEnd.Caption = "End";
            this.colEnd.FieldName = "End";
            this.colEnd.Name = "colEnd";
            this.colEnd.Visible = true;
            this.colEnd.VisibleIndex = 1;
            // 
            // colRemarks
            // 
            this.colRemarks.FieldName = "Remarks";
            this.colRemarks.Name = "colRemarks";
            this.colRemarks.Visible = true;
            this.colRemarks.VisibleIndex = 5;
            // 
            // colUserName
            // 
            this.colUserName.FieldName = "UserName";
            this.colUserName.Name = "colUserName";
            this.colUserName.Visible = true;
            this.colUserName.VisibleIndex = 6;
            // 
            // colStart
            // 
            this.colStart.Caption = "Start";
            this.colStart.FieldName = "Start";
            this.colStart.Name = "colStart";
            this.colStart.OptionsColumn.ShowCaption = true;
            this.colStart.Visible = true;
            this.colStart.VisibleIndex = 4;
            // 
            // kanbanGridControl
            // 
            this.kanbanGridControl.DataSource = typeof(MyKanbanActivityItemInfo);
            this.kanbanGridControl.Dock = System.Windows.Forms.DockStyle.Fill;
            this.kanbanGridControl.Location = new System.Drawing.Point(0, 0);
            this.kanbanGridControl.MainView = this.kanbanView;
            this.kanbanGridControl.Name = "kanbanGridControl";
            this.kanbanGridControl.Size = new System.Drawing.Size(416, 341);
            this.kanbanGridControl.TabIndex = 0;
            this.kanbanGridControl.ViewCollection.AddRange(new DevExpress.XtraGrid.Views.Base.BaseView[] {
            this.kanbanView});
            // 
            // kanbanView
            // 
            this.kanbanView.Appearance.EmptySpace.BackColor = System.Drawing.Color.WhiteSmoke;
            this.kanbanView.Appearance.EmptySpace.Options.UseBackColor = true;
            this.kanbanView.Appearance.Group.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(224)))), ((int)(((byte)(224)))), ((int)(((byte)(224)))));
            this.kanbanView.Appearance.Group.Font = new System.Drawing.Font("Tahoma", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(204)));
            this.kanbanView.Appearance.Group.ForeColor = System.Drawing.Color.Gray;
            this.kanbanView.Appearance.Group.Options.UseBackColor = true;
            this.kanbanView.Appearance.Group.Options.UseFont = true;
            this.kanbanView.Appearance.Group.Options.UseForeColor = true;
            this.kanbanView.Appearance.ItemFocused.BackColor = System.Drawing.Color.Silver;
            this.kanbanView.Appearance.ItemFocused.Options.UseBackColor = true;
            this.kanbanView.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder;
            this.kanbanView.Columns.AddRange(new DevExpress.XtraGrid.Columns.GridColumn[] {
            this.colStatus,
            this.colSubject,
            this.colStart,
            this.colEnd,
            this.colItemId,
            this.colStatusId,
            this.colRemarks,
            this.colUserName});
            this.kanbanView.ColumnSet.GroupColumn = this.colStatusId;
            this.kanbanView.FocusBorderColor = System.Drawing.Color.Transparent;
            this.kanbanView.GridControl = this.kanbanGridControl;
            this.kanbanView.Name = "kanbanView";
            this.kanbanView.OptionsDragDrop.AllowDrag = true;
            this.kanbanView.OptionsKanban.GroupFooterButton.Visible = DevExpress.Utils.DefaultBoolean.False;
            this.kanbanView.OptionsKanban.GroupHeaderContextButtonOptions.AllowGlyphSkinning = true;
            this.kanbanView.OptionsKanban.GroupHeaderContextButtonOptions.AllowHtmlText = true;
            addTaskButton.AlignmentOptions.Panel = DevExpress.Utils.ContextItemPanel.Bottom;
            addTaskButton.AlignmentOptions.Position = DevExpress.Utils.ContextItemPosition.Far;
            addTaskButton.AllowGlyphSkinning = DevExpress.Utils.DefaultBoolean.True;
            addTaskButton.AllowHtmlText = DevExpress.Utils.DefaultBoolean.False;
            addTaskButton.AppearanceNormal.Options.UseImage = true;
            addTaskButton.Caption = "taskBtn";
            addTaskButton.Id = new System.Guid("680f7573-8fe5-4a18-92a1-d2b653a79329");
            addTaskButton.Name = "addTaskButton";
            addTaskButton.Visibility = DevExpress.Utils.ContextItemVisibility.Visible;
            addCallButton.AlignmentOptions.Panel = DevExpress.Utils.ContextItemPanel.Bottom;
            addCallButton.AlignmentOptions.Position = DevExpress.Utils.ContextItemPosition.Far;
            addCallButton.Caption = "callBtn";
            addCallButton.Id = new System.Guid("6a5008f0-eae7-4127-9bff-4007bf798407");
            addCallButton.Name = "addCallButton";
            addCallButton.Visibility = DevExpress.Utils.ContextItemVisibility.Visible;
            this.kanbanView.OptionsKanban.GroupHeaderContextButtons.Add(addTaskButton);
            this.kanbanView.OptionsKanban.GroupHeaderContextButtons.Add(addCallButton);
            this.kanbanView.OptionsKanban.ShowGroupBackground = DevExpress.Utils.DefaultBoolean.True;
            this.kanbanView.OptionsTiles.ColumnCount = 2;
            this.kanbanView.OptionsTiles.GroupTextPadding = new System.Windows.Forms.Padding(0, 5, -1, 5);
            this.kanbanView.OptionsTiles.IndentBetweenGroups = 12;
            this.kanbanView.OptionsTiles.ItemBorderVisibility = DevExpress.XtraEditors.TileItemBorderVisibility.Never;
            this.kanbanView.OptionsTiles.ItemPadding = new System.Windows.Forms.Padding(10);
            this.kanbanView.OptionsTiles.ItemSize = new System.Drawing.Size(403, 176);
            this.kanbanView.OptionsTiles.LayoutMode = DevExpress.XtraGrid.Views.Tile.TileViewLayoutMode.Kanban;
            this.kanbanView.OptionsTiles.Padding = new System.Windows.Forms.Padding(20);
            this.kanbanView.OptionsTiles.RowCount = 3;
            this.kanbanView.OptionsTiles.StretchItems = true;
            this.kanbanView.OptionsView.BackgroundColorMode = DevExpress.XtraGrid.Views.Tile.BackgroundColorMode.UseItemBackColor;
            this.kanbanView.SortInfo.AddRange(new DevExpress.XtraGrid.Columns.GridColumnSortInfo[] {
            new DevExpress.XtraGrid.Columns.GridColumnSortInfo(this.colStatusId, DevExpress.Data.ColumnSortOrder.Ascending)});
            tableColumnDefinition1.Length.Value = 19D;
            tableColumnDefinition2.Length.Value = 6D;
            tableColumnDefinition3.Length.Value = 21D;
            tableColumnDefinition4.Length.Value = 20D;
            tableColumnDefinition5.Length.Value = 317D;
            this.kanbanView.TileColumns.Add(tableColumnDefinition1);
            this.kanbanView.TileColumns.Add(tableColumnDefinition2);
            this.kanbanView.TileColumns.Add(tableColumnDefinition3);
            this.kanbanView.TileColumns.Add(tableColumnDefinition4);
            this.kanbanView.TileColumns.Add(tableColumnDefinition5);
            tableRowDefinition1.AutoHeight = true;
            tableRowDefinition1.Length.Value = 0D;
            tableRowDefinition2.Length.Value = 9D;
            tableRowDefinition3.AutoHeight = true;
            tableRowDefinition3.Length.Value = 50D;
            tableRowDefinition4.Length.Value = 7D;
            tableRowDefinition5.AutoHeight = true;
            tableRowDefinition5.Length.Value = 33D;
            tableRowDefinition6.Length.Value = 6D;
            tableRowDefinition7.AutoHeight = true;
            tableRowDefinition7.Length.Value = 23D;
            tableRowDefinition8.Length.Value = 7D;
            tableRowDefinition9.AutoHeight = true;
            tableRowDefinition9.Length.Value = 21D;
            this.kanbanView.TileRows.Add(tableRowDefinition1);
            this.kanbanView.TileRows.Add(tableRowDefinition2);
            this.kanbanView.TileRows.Add(tableRowDefinition3);
            this.kanbanView.TileRows.Add(tableRowDefinition4);
            this.kanbanView.TileRows.Add(tableRowDefinition5);
            this.kanbanView.TileRows.Add(tableRowDefinition6);
            this.kanbanView.TileRows.Add(tableRowDefinition7);
            this.kanbanView.TileRows.Add(tableRowDefinition8);
            this.kanbanView.TileRows.Add(tableRowDefinition9);
            tableSpan1.ColumnIndex = 1;
            tableSpan1.ColumnSpan = 2;
            tableSpan1.RowIndex = 8;
            tableSpan2.ColumnIndex = 2;
            tableSpan2.ColumnSpan = 3;
            tableSpan2.RowIndex = 6;
            tableSpan3.ColumnSpan = 5;
            tableSpan3.RowIndex = 4;
            tableSpan4.ColumnSpan = 5;
            tableSpan4.RowIndex = 2;
            this.kanbanView.TileSpans.Add(tableSpan1);
            this.kanbanView.TileSpans.Add(tableSpan2);
            this.kanbanView.TileSpans.Add(tableSpan3);
            this.kanbanView.TileSpans.Add(tableSpan4);
            subjectElement.Appearance.Normal.Font = new System.Drawing.Font("Tahoma", 14F);
            subjectElement.Appearance.Normal.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(9)))), ((int)(((byte)(100)))), ((int)(((byte)(176)))));
            subjectElement.Appearance.Normal.Options.UseFont = true;
            subjectElement.Appearance.Normal.Options.UseForeColor = true;
            subjectElement.Column = this.colSubject;
            subjectElement.ImageOptions.ImageAlignment = DevExpress.XtraEditors.TileItemContentAlignment.MiddleCenter;
            subjectElement.ImageOptions.ImageScaleMode = DevExpress.XtraEditors.TileItemImageScaleMode.Squeeze;
            subjectElement.Name = "colSubject";
            subjectElement.RowIndex = 2;
            subjectElement.StretchHorizontal = true;
            subjectElement.Text = "colSubject";
            subjectElement.TextAlignment = DevExpress.XtraEditors.TileItemContentAlignment.MiddleLeft;
            endElement.Appearance.Normal.Font = new System.Drawing.Font("Tahoma", 10F);
            endElement.Appearance.Normal.Options.UseFont = true;
            endElement.Column = this.colEnd;
            endElement.ColumnIndex = 4;
            endElement.ImageOptions.ImageAlignment = DevExpress.XtraEditors.TileItemContentAlignment.MiddleCenter;
            endElement.ImageOptions.ImageScaleMode = DevExpress.XtraEditors.TileItemImageScaleMode.Squeeze;
            endElement.Name = "colEnd";
            endElement.RowIndex = 8;
            endElement.Text = "colEnd";
            endElement.TextAlignment = DevExpress.XtraEditors.TileItemContentAlignment.MiddleRight;
            typeIndicatorElement.Appearance.Normal.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(192)))), ((int)(((byte)(0)))));
            typeIndicatorElement.Appearance.Normal.Options.UseBackColor = true;
            typeIndicatorElement.Height = 5;
            typeIndicatorElement.ImageOptions.ImageAlignment = DevExpress.XtraEditors.TileItemContentAlignment.MiddleCenter;
            typeIndicatorElement.ImageOptions.ImageScaleMode = DevExpress.XtraEditors.TileItemImageScaleMode.Squeeze;
            typeIndicatorElement.Name = "colTypeIndicator";
            typeIndicatorElement.Text = "";
            typeIndicatorElement.TextAlignment = DevExpress.XtraEditors.TileItemContentAlignment.MiddleLeft;
            typeIndicatorElement.Width = 40;
            attachmentElement.ImageOptions.Image = ((System.Drawing.Image)(resources.GetObject("resource.Image")));
            attachmentElement.ImageOptions.ImageAlignment = DevExpress.XtraEditors.TileItemContentAlignment.MiddleCenter;
            attachmentElement.ImageOptions.ImageScaleMode = DevExpress.XtraEditors.TileItemImageScaleMode.Squeeze;
            attachmentElement.ImageOptions.ImageSize = new System.Drawing.Size(16, 16);
            attachmentElement.Name = "colAttachmentExists";
            attachmentElement.RowIndex = 8;
            attachmentElement.Text = "";
            relatedActivElement.AnchorAlignment = DevExpress.Utils.AnchorAlignment.Right;
            relatedActivElement.ColumnIndex = 1;
            relatedActivElement.ImageOptions.Image = ((System.Drawing.Image)(resources.GetObject("resource.Image1")));
            relatedActivElement.ImageOptions.ImageAlignment = DevExpress.XtraEditors.TileItemContentAlignment.MiddleCenter;
            relatedActivElement.ImageOptions.ImageScaleMode = DevExpress.XtraEditors.TileItemImageScaleMode.Squeeze;
            relatedActivElement.ImageOptions.ImageSize = new System.Drawing.Size(16, 16);
            relatedActivElement.Name = "colRelatedActiv";
            relatedActivElement.RowIndex = 8;
            relatedActivElement.Text = "";
            remarksElement.Appearance.Normal.Font = new System.Drawing.Font("Tahoma", 10F);
            remarksElement.Appearance.Normal.Options.UseFont = true;
            remarksElement.Column = this.colRemarks;
            remarksElement.ImageOptions.ImageAlignment = DevExpress.XtraEditors.TileItemContentAlignment.MiddleCenter;
            remarksElement.ImageOptions.ImageScaleMode = DevExpress.XtraEditors.TileItemImageScaleMode.Squeeze;
            remarksElement.Name = "colRemarks";
            remarksElement.RowIndex = 4;
            remarksElement.StretchHorizontal = true;
            remarksElement.Text = "colRemarks";
            remarksElement.TextAlignment = DevExpress.XtraEditors.TileItemContentAlignment.TopLeft;
            commentedElement.AnchorAlignment = DevExpress.Utils.AnchorAlignment.Right;
            commentedElement.ColumnIndex = 3;
            commentedElement.ImageOptions.Image = ((System.Drawing.Image)(resources.GetObject("resource.Image2")));
            commentedElement.ImageOptions.ImageAlignment = DevExpress.XtraEditors.TileItemContentAlignment.MiddleCenter;
            commentedElement.ImageOptions.ImageScaleMode = DevExpress.XtraEditors.TileItemImageScaleMode.Squeeze;
            commentedElement.ImageOptions.ImageSize = new System.Drawing.Size(16, 16);
            commentedElement.Name = "colIsCommented";
            commentedElement.RowIndex = 8;
            commentedElement.Text = "";
            userAvatarElement.ImageOptions.Image = ((System.Drawing.Image)(resources.GetObject("resource.Image3")));
            userAvatarElement.ImageOptions.ImageAlignment = DevExpress.XtraEditors.TileItemContentAlignment.MiddleLeft;
            userAvatarElement.ImageOptions.ImageScaleMode = DevExpress.XtraEditors.TileItemImageScaleMode.Squeeze;
            userAvatarElement.ImageOptions.ImageSize = new System.Drawing.Size(16, 16);
            userAvatarElement.Name = "colUserAvatar";
            userAvatarElement.RowIndex = 6;
            userAvatarElement.Text = "";
            userAvatarElement.TextAlignment = DevExpress.XtraEditors.TileItemContentAlignment.MiddleLeft;
            userNameElement.Appearance.Normal.Font = new System.Drawing.Font("Tahoma", 12F);
            userNameElement.Appearance.Normal.Options.UseFont = true;
            userNameElement.Column = this.colUserName;
            userNameElement.ColumnIndex = 4;
            userNameElement.ImageOptions.ImageAlignment = DevExpress.XtraEditors.TileItemContentAlignment.MiddleCenter;
            userNameElement.ImageOptions.ImageScaleMode = DevExpress.XtraEditors.TileItemImageScaleMode.Squeeze;
            userNameElement.Name = "colUserName";
            userNameElement.RowIndex = 6;
            userNameElement.Text = "colUserName";
            userNameElement.TextAlignment = DevExpress.XtraEditors.TileItemContentAlignment.MiddleLeft;
            this.kanbanView.TileTemplate.Add(subjectElement);
            this.kanbanView.TileTemplate.Add(endElement);
            this.kanbanView.TileTemplate.Add(typeIndicatorElement);
            this.kanbanView.TileTemplate.Add(attachmentElement);
            this.kanbanView.TileTemplate.Add(relatedActivElement);
            this.kanbanView.TileTemplate.Add(remarksElement);
            this.kanbanView.TileTemplate.Add(commentedElement);
            this.kanbanView.TileTemplate.Add(userAvatarElement);
            this.kanbanView.TileTemplate.Add(userNameElement);
            this.kanbanView.BeforeItemDrag += new DevExpress.XtraGrid.Views.Tile.TileViewBeforeItemDragEventHandler(this.kanbanView_BeforeItemDrag);
            this.kanbanView.ItemDrop += new DevExpress.XtraGrid.Views.Tile.TileViewItemDropEventHandler(this.kanbanView_ItemDrop);
            this.kanbanView.ItemDoubleClick += new DevExpress.XtraGrid.Views.Tile.TileViewItemClickEventHandler(this.kanbanView_ItemDoubleClick);
            this.kanbanView.ItemCustomize += new DevExpress.XtraGrid.Views.Tile.TileViewItemCustomizeEventHandler(this.kanbanView_ItemCustomize);
            this.kanbanView.GroupFooterButtonClick += new DevExpress.XtraGrid.Views.Tile.GroupFooterButtonClickEventHandler(this.kanbanView_GroupFooterButtonClick);
            this.kanbanView.GroupHeaderContextButtonClick += new DevExpress.XtraGrid.Views.Tile.GroupHeaderContextButtonClickEventHandler(this.kanbanView_GroupHeaderContextButtonClick);
            this.kanbanView.FocusedRowChanged += new DevExpress.XtraGrid.Views.Base.FocusedRowChangedEventHandler(this.kanbanView_FocusedRowChanged);
            this.kanbanView.CustomColumnDisplayText += new DevExpress.XtraGrid.Views.Base.CustomColumnDisplayTextEventHandler(this.kanbanView_CustomColumnDisplayText);
            // 
            // colStatus
            // 
            this.colStatus.Caption = "Status";
            this.colStatus.FieldName = "Status";
            this.colStatus.Name = "colStatus";
            this.colStatus.Visible = true;
            this.colStatus.VisibleIndex = 2;
            // 
            // colItemId
            // 
            this.colItemId.FieldName = "ItemId";
            this.colItemId.Name = "colItemId";
            this.colItemId.Visible = true;
            this.colItemId.VisibleIndex = 0;
            // 
            // colStatusId
            // 
            this.colStatusId.FieldName = "StatusId";
            this.colStatusId.Name = "colStatusId";
            // 
            // MyTasksKanbanView
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.kanbanGridControl);
            this.Name = "MyTasksKanbanView";
            this.Size = new System.Drawing.Size(416, 341);
            ((System.ComponentModel.ISupportInitialize)(this.kanbanGridControl)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.kanbanView)).EndInit();
            this.ResumeLayout(false);
        }

        #region IMenuProvider implementation

        /// <summary>
        /// Raised when the control's available menu items have changed and the host should refresh visible menu content.
        /// </summary>
        public event IMenuProvider.MenuChangedEventHandler MenuChanged;

        /// <summary>
        /// Provides the menus of this control. When an item is selected its object actions are filled and included;
        /// otherwise the object actions menu is left out.
        /// </summary>
        /// <returns>All menu items supported by this IMenuProvider implementation that exist in the host.</returns>
        /// <exception cref="BW2CancelledException">If the host's item is closed or not available.</exception>
        public IEnumerable<MenuItem> GetMenus()
        {
            // A missing container or data provider counts as closed and cancels the menu request.
            if (hostControl.Container?.ControlDataProvider?.IsClosed ?? true)
            {
                throw new BW2CancelledException("Item was closed");
            }
            long id = this.selectedItem.Id;
            var items = new List<MenuItem>();
            // An id of 0 means no selection; in that case ObjectActions is left out of the
            // returned menus.
            if (id != 0)
            {
                // The object actions are rebuilt on every GetMenus call, so they always reflect
                // the current selection.
                FillActions(selectedItem);
                // Only keys that already exist in the host menu are returned, so missing entries
                // are skipped rather than returned as null.
                items.AddRange(GetSupportedMenuKeys().Where(menuKey => hostControl.MenuItem.get_Item(menuKey) != null).Select(menuKey => hostControl.MenuItem.get_Item(menuKey)));
            }
            else
            {
                items.AddRange(GetSupportedMenuKeys().Where(menuKey => hostControl.MenuItem.get_Item(menuKey) != null && menuKey != "ObjectActions").Select(menuKey => hostControl.MenuItem.get_Item(menuKey)));
            }
            return items;
        }

        /// <summary>
        /// Returns the keys of the menu entries this control supports so hosts can retrieve and manage those menu items.
        /// </summary>
        /// <returns>An <see cref="IEnumerable{String}"/> containing the supported menu key identifiers in UI order.</returns>
        public IEnumerable<string> GetSupportedMenuKeys()
        {
            var lst = new List<string>();
            // The order of these keys sets the order of the menus returned by GetMenus.
            lst.AddRange(new string[] { "Task", "Call" });
            lst.Add("ObjectActions");
            return lst;
        }

        /// <summary>
        /// Gets the GUID of the business object of the host's current business item.
        /// </summary>
        /// <returns>The unique identifier of the owning business object, or <c>null</c> when no business item is set.</returns>
        public string GetOwnerBusinessObjectGuid()
        {
            return this.hostControl.Container.BusinessItem?.BusinessObject.GUID;
        }

        /// <summary>
        /// Retrieves the <see cref="IBrowseable"/> that describes the data shown by this kanban view.
        /// </summary>
        /// <returns>The <see cref="IBrowseable"/> currently bound to the view.</returns>
        private IBrowseable GetBOInfo()
        {
            // The business object info is read again on every call, so it follows later changes to
            // the host pattern.
            return DefaultBusinessObjectInfo;
        }

        private IBrowseable _defaultBusinessObjectInfo;

        private IBrowseable DefaultBusinessObjectInfo
        {
            get
            {
                // The business object info comes from the host's browse layout only when the host
                // pattern asks to replace the business object GUID; in every other case the
                // default field is returned.
                if (this.hostControl.Container.Pattern == null || (this.hostControl.Container.Pattern != null && this.hostControl.Container.Pattern.ReplaceBOGUID == false))
                {
                    return _defaultBusinessObjectInfo;
                }
                var browserLayout = this.hostControl.Container.BusinessItem as BrowseLayoutItem;
                if (browserLayout != null)
                {
                    return browserLayout.BrowseInfo;
                }

                return _defaultBusinessObjectInfo;
            }
        }

        /// <summary>
        /// Adds the "new item" entries to the provided menu and the standalone "Call" and "Task" menu items that create and show a new call or task.
        /// </summary>
        /// <param name="menuItem">The root menu to which the menu items will be added.</param>
        /// <returns>The single new-item entry, a drop-down button holding several of them, or <see langword="null"/> if none was created.</returns>
        private MenuItem AddNewMenuItem(MenuItem menuItem)
        {
            const string menuKeyNew = "KanbanMenuNew";

            // AddNewMenuItems returns null when there is no permission or when the info is neither
            // a single object nor a group; no new-item entry is made then.
            var addMenuItems = this.AddNewMenuItems(menuItem, menuKeyNew);
            MenuItem addMenuItem = null;
            if (addMenuItems != null && addMenuItems.Length > 0)
            {
                if (addMenuItems.Length == 1)
                {
                    addMenuItem = addMenuItems[0];
                }
                else
                {
                    // When a drop-down entry for the selected item already exists it stays the
                    // default button; otherwise the first new-item entry becomes the default.
                    var dropDownMenu = menuItem.FindMenuItem(menuKeyNew + selectedItem.Id);
                    if (dropDownMenu == null)
                    {
                        addMenuItem = menuItem.AddDropDownButton("DropDownNew", addMenuItems, string.Empty, addMenuItems[0], string.Empty);
                    }
                    else
                    {
                        addMenuItem = menuItem.AddDropDownButton("DropDownNew", addMenuItems, string.Empty, dropDownMenu, string.Empty);
                    }
                }
            }

            var newCall = menuItem.Add("Call", "Call", "ClbTasksCall", "Call");
            // The ribbon properties put Call and Task in the "New" group of the host ribbon.
            newCall["RibbonProperties"] = "group=aNew;groupText=New";
            newCall.OnClick += async (s, e) =>
            {
                await context.ExecuteAsInteractiveAsync(async i =>
                {
                    // The new call is created through the delegate with CallGuid as its type and
                    // is shown once it is returned.
                    var newItem = await this.info.CreateAndGetItemFunc(i, this.info.CallGuid);
                    newItem.Show();
                });                
            };

            var newTask = menuItem.Add("Task", "Task", "ClbTasksTask", "Task");
            newTask["RibbonProperties"] = "group=aNew;groupText=New";
            newTask.OnClick += async (s, e) =>
            {
                await context.ExecuteAsInteractiveAsync(async i =>
                {
                    // The new task is created through the delegate with TaskGuid as its type and
                    // is shown once it is returned.
                    var newItem = await this.info.CreateAndGetItemFunc(i, this.info.TaskGuid);
                    newItem.Show();
                });
            };

            return addMenuItem;
        }

        /// <summary>
        /// Adds New-menu entries for the business object type (or each member of a business object group) in the supplied menu hierarchy,
        /// for which the user has the create permission.
        /// </summary>
        /// <param name="menuItem">The parent menu into which new-item menu entries will be inserted.</param>
        /// <param name="key">The base key used to name the created menu items.</param>
        /// <returns>The created new-item menu entries; <c>null</c> when the user lacks permission or the business object info is of another kind.</returns>
        private MenuItem[] AddNewMenuItems(MenuItem menuItem, string key)
        {
            var boInfo = GetBOInfo();
            if (boInfo is BusinessObjectInfo businessObjectInfo)
            {
                bool checkResult = false;
                // The check asks for the Create permission on the object's security group.
                context.ExecuteAsInteractive(i => checkResult= info.UserHasPermissionFunc(i, businessObjectInfo.SecurityGroupGUID, Nortavex.ObjectModel.ItemPermission.Create, businessObjectInfo));
                if (checkResult)
                {
                    // "NewItem" is added only once, so calling this again reuses the existing
                    // entry.
                    if (!menuItem.get_KeyExists("NewItem"))
                    {
                        menuItem.Add("NewItem", businessObjectInfo.CurrentCaption, businessObjectInfo.PictureKey, businessObjectInfo.CurrentCaption);
                    }
                    return new MenuItem[] { menuItem.get_Item("NewItem") };
                }
            }
            else if (boInfo is BusinessObjectGroupInfo)
            {
                // The old InternalItems node is removed and rebuilt so that permissions and
                // members are evaluated again.
                if (menuItem.get_KeyExists("InternalItems"))
                {
                    menuItem.get_Item("InternalItems").Remove();
                }
                var newMenuItemInternalItems = menuItem.Add("InternalItems", string.Empty);
                var groupInfo = (BusinessObjectGroupInfo)this.DefaultBusinessObjectInfo;
                // MembersGUID is a comma-separated list; each member is resolved and checked on
                // its own.
                var bos = Strings.Split(groupInfo.MembersGUID, ",");
                foreach (var tmpKey in bos)
                {
                    BusinessObjectInfo boi = null;
                    context.ExecuteAsInteractive(i => boi = this.info.GetBusinessObjectInfoFunc(i, tmpKey));
                    
                    bool checkResult = false;
                    context.ExecuteAsInteractive(k=> checkResult= info.UserHasPermissionFunc(k, boi.SecurityGroupGUID, Nortavex.ObjectModel.ItemPermission.Create, boi));
                    if (checkResult)
                    {
                        var pictureKey = boi.PictureKey;
                        // A member with a blank picture key gets the "new" image.
                        if (string.IsNullOrEmpty(pictureKey.Trim()))
                        {
                            pictureKey = "new";
                        }
                        if (!menuItem.get_KeyExists(string.Concat(key, tmpKey)))
                        {
                            newMenuItemInternalItems.Add(string.Concat(key, tmpKey), boi.CurrentCaption, pictureKey, boi.CurrentCaption);
                        }
                    }
                }
                var newItems = newMenuItemInternalItems.GetChildren();
                // Sorting is needed only when there are at least two entries (upper bound of 1 or
                // more).
                if (newItems.GetUpperBound(0) >= 1)
                {
                    Array.Sort(newItems, new MenuItemCompareByName());
                }

                return newItems;
            }

            return null;
        }

        /// <summary>
        /// Clears the host control's menu and adds the new-item entries and the "Call" and "Task" menu items.
        /// Exceptions are logged to the portal trace.
        /// </summary>
        private void ConfigureToolbar()
        {
            try
            {
                var menuAllItems = hostControl.MenuItem;

                // The host menu is emptied first, so ConfigureToolbar replaces all existing
                // entries instead of adding to them.
                menuAllItems.Clear();
                AddNewMenuItem(menuAllItems);

            }
            catch (Exception ex)
            {
                // Errors are logged and not rethrown, so Init continues and subscribes
                // RefreshDataEvent even when the menus fail to build.
                hostControl.Container.ControlDataProvider.Portal.Trace.Log(ex, this);
            }
        }


        #endregion IMenuProvider implementation
    }
}
