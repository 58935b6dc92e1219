/*
 * Shows four read-only grids (current sessions, locked items, checked-out documents and past
 * sessions), each filled by a load delegate on the CurrentActivitiesViewInfo handed to Init. Init
 * has to run before the control's Load event, because the Load handler calls ReloadData, which
 * reads info and context. ReloadData suspends painting of all grids, fetches the user settings,
 * restores the saved layout only on first load, then sets captions and loads each grid in turn.
 * Clicks on underlined columns pass an id to OpenItemAction, and right clicks open menus that
 * terminate sessions or unlock items. Close writes the layout bytes back through
 * SaveWidgetSettingsAction before the control is disposed.
 */
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Controls.Grid;
using DevExpress.Data;
using DevExpress.Utils;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Base;
using DevExpress.XtraGrid.Views.Grid;
using DevExpress.XtraLayout;
using DevExpress.XtraMap;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.Explorer;
using Nortavex.Controls.MenuActions;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using DevExpress.XtraSpellChecker.Native;
using Nortavex.Controls;
using OblaTec.BW2Browser;

namespace Nortavex.Controls.PortalAdministration.CurrentActivitiesOverview
{
    internal partial class CurrentActivitiesView : System.Windows.Forms.UserControl, ICurrentActivitiesView, INavigationItemView
    {
        /// <summary>
        /// Set by Init and used everywhere else for captions, load delegates, actions and the
        /// refresh event; it stays null until Init runs.
        /// </summary>
        private CurrentActivitiesViewInfo info;
        /// <summary>
        /// Resolved from ContainerFactory in Init; every load and every menu action runs through it
        /// as interactive work.
        /// </summary>
        private IInteractiveContext context;
        /// <summary>
        /// Holds a default instance until ReloadData replaces it with the result of
        /// GetWidgetSettingsFunc; SaveUserSettings stores the layout bytes in it on Close.
        /// </summary>
        CurrentActivitiesUserSettingsInfo UserSettings = new CurrentActivitiesUserSettingsInfo();
        public CurrentActivitiesView()
        {
            InitializeComponent();

            // The first data load waits for Load rather than running here, because info and
            // context are only set later, in Init.
            Load += CurrentActivitiesView_Load;
        }

        /// <summary>
        /// The context menus are built here and not in the constructor, because their captions,
        /// icons and actions come from info.
        /// </summary>
        public void Init(CurrentActivitiesViewInfo currentActivitiesViewInfo)
        {
            info = currentActivitiesViewInfo;

            // Subscribing here means every later refresh raised by info reloads all four grids.
            info.RefreshDataEvent += Info_RefreshDataEvent;

            context = ContainerFactory.GetItem<IInteractiveContext>();
            InitCurrentSessionsContextMenu();
            InitLockedItemsContextMenu();
        }

        private void Info_RefreshDataEvent()
        {
            this.SafeInvoke(async i =>
            {
                // restoreLayout is false, so a refresh keeps the splitters and collapsed groups
                // the user has now instead of reapplying the stored layout.
                await ReloadData(restoreLayout: false);
            });
        }

        /// <summary>
        /// The menu item collects the selected current-session rows and passes them to
        /// TerminateSessionFunc, then reloads only the current sessions grid.
        /// </summary>
        private void InitCurrentSessionsContextMenu()
        {
            currentSessionsContextMenuStrip.Items.Add(info.TerminateSessionCaption, info.TerminateSessionIcon, new EventHandler((s, e) =>
            {
                var selection = gridView1.GetSelectedRows();
                // When no row is selected, for example in an empty grid, the menu does nothing and
                // no terminate call is made.
                if (selection.Length == 0)
                    return;

                var selectedItems = new List<CurrentActivityInfo>();
                foreach (int index in selection)
                {
                    var session = gridView1.GetRow(index) as CurrentActivityInfo;
                    selectedItems.Add(session);
                }
                //reload data after selected sessions are terminated
                context.ExecuteAsInteractive(i =>
                {
                    info.TerminateSessionFunc.Invoke(i, selectedItems);
                    CurrentSessionGroupProcessing();
                });
            })).Name = info.UnlockItemCaption;
        }
        /// <summary>
        /// gridView2 allows multi-select, so several locked rows can be unlocked in one call, after
        /// which only the locked items grid is reloaded.
        /// </summary>
        private void InitLockedItemsContextMenu()
        {
            lockedItemsContextMenuStrip.Items.Add(info.UnlockItemCaption, info.UnlockItemIcon, new EventHandler((s, e) =>
            {
                var selection = gridView2.GetSelectedRows();
                if (selection.Length == 0)
                    return;

                var selectedItems = new List<LockedItemInfo>();
                foreach (int index in selection)
                {
                    var lockedItem = gridView2.GetRow(index) as LockedItemInfo;
                    selectedItems.Add(lockedItem);
                }
                //reload data after selected item is unlocked
                context.ExecuteAsInteractive(i =>
                {
                    info.UnlockItemFunc.Invoke(i, selectedItems);
                    LoadLockedItemsData();
                });
            })).Name = info.UnlockItemCaption;
        }

        /// <summary>
        /// BeginUpdate and EndUpdate bracket the whole reload so each grid repaints once; the
        /// finally block ends the update even if a load delegate throws.
        /// </summary>
        private async Task ReloadData(bool restoreLayout = false)
        {
            try
            {
                CurrentSessionsGrid.BeginUpdate();
                SessionsGrid.BeginUpdate();
                LockedItemsGrid.BeginUpdate();
                CheckedOutDocsGrid.BeginUpdate();
                // Settings are fetched before RestoreLayoutSettings runs, because that method
                // reads UserSettings.Layout.
                UserSettings = info.GetWidgetSettingsFunc();
                if (restoreLayout)
                {
                    RestoreLayoutSettings();
                }
                // Each grid is awaited in turn, so an exception in an earlier load skips the later
                // ones and goes straight to the finally block.
                await CurrentSessionGroupProcessing();
                await LoadLockedItemsProcessing();
                await LoadCheckedOutDocsProcessing();
                await LoadSessionsProcessing();
            }
            finally
            {
                CurrentSessionsGrid.EndUpdate();
                LockedItemsGrid.EndUpdate();
                CheckedOutDocsGrid.EndUpdate();
                SessionsGrid.EndUpdate();
            }
        }

        private void CurrentActivitiesView_Load(object sender, EventArgs e)
        {
            this.SafeInvoke(async i =>
            {
                // This is the only caller that passes restoreLayout true, so the stored layout is
                // applied once when the control first loads.
                await ReloadData(restoreLayout: true);
            });
        }

        /// <summary>
        /// Captions from info replace the designer defaults before the data arrives; the three
        /// other processing methods follow the same pattern for their own grids.
        /// </summary>
        private async Task LoadSessionsProcessing()
        {
            this.sessionsGroup.Text = info.SessionsCaptions.GroupName;
            this.gridColumn_SessionUser.Caption = info.SessionsCaptions.UserColumnCaption;
            this.gridColumn_SessionType.Caption = info.SessionsCaptions.TypeColumnCaption;
            this.gridColumn_SessionDate.Caption = info.SessionsCaptions.DateColumnCaption;
            this.gridColumn_SessionCount.Caption = info.SessionsCaptions.CountColumnCaption;

            await context.ExecuteAsInteractiveAsync(async i =>
            {
                await LoadSessionsData();
            });
        }

        private async Task LoadCheckedOutDocsProcessing()
        {
            this.checkedOutDocumentsGroup.Text = info.CheckedOutDocumentsCaptions.GroupName;
            this.gridColumn_CheckedOutDoc_DocName.Caption = info.CheckedOutDocumentsCaptions.DocumentNameColumnCaption;
            this.gridColumn_CheckedOutDoc_LockedBy.Caption = info.CheckedOutDocumentsCaptions.LockedByColumnCaption;
            this.gridColumn_CheckedOutDoc_LockedOn.Caption = info.CheckedOutDocumentsCaptions.LockedOnColumnCaption;
            this.gridColumn_CheckedOutDoc_LockedSince.Caption = info.CheckedOutDocumentsCaptions.LockedSinceColumnCaption;

            await context.ExecuteAsInteractiveAsync(async i =>
            {
                await LoadCheckedOutDocsData();
            });
        }

        /// <summary>
        /// Only the load is reused by the unlock menu, so the captions are not reset after an
        /// unlock.
        /// </summary>
        private async Task LoadLockedItemsProcessing()
        {
            this.currentlyLockedItemsGroup.Text = info.CurrentlyLockedItemsCaptions.GroupName;
            this.gridColumn_LockedComputerName.Caption = info.CurrentlyLockedItemsCaptions.ComputerNameColumnCaption;
            this.gridColumn_LockedDate.Caption = info.CurrentlyLockedItemsCaptions.DateColumnCaption;
            this.gridColumn_LockedUser.Caption = info.CurrentlyLockedItemsCaptions.UserColumnCaption;
            this.gridColumn_Record.Caption = info.CurrentlyLockedItemsCaptions.RecordColumnCaption;

            await context.ExecuteAsInteractiveAsync(async i =>
            {
                await LoadLockedItemsData();
            });
        }
        /// <summary>
        /// Besides ReloadData, the terminate menu also calls this, which resets the captions and
        /// reloads the grid.
        /// </summary>
        private async Task CurrentSessionGroupProcessing()
        {
            this.currentSessionsGroup.Text = info.CurrentSessionsCaptions.GroupName;
            this.gridColumn_User.Caption = info.CurrentSessionsCaptions.UserColumnCaption;
            this.gridColumn_Start.Caption = info.CurrentSessionsCaptions.StartColumnCaption;
            this.gridColumn_LastActive.Caption = info.CurrentSessionsCaptions.LastActiveColumnCaption;
            this.gridColumn_ComputerName.Caption = info.CurrentSessionsCaptions.ComputerNameColumnCaption;
            await context.ExecuteAsInteractiveAsync(async i =>
            {
                await LoadCurrentActivitiesData();
            });
        }

        /// <summary>
        /// Awaits the load delegate and then assigns DataSource inside SafeInvoke; the next three
        /// load methods do the same for their own grids.
        /// </summary>
        private async Task LoadCurrentActivitiesData()
        {
            var data = await info.CurrentActivities_LoadDataFunc();

            var result = data;
            this.SafeInvoke(i =>
            {
                this.CurrentSessionsGrid.DataSource = result;
            });

        }

        private async Task LoadLockedItemsData()
        {
            var data = await info.LockedItems_LoadDataFunc();

            var result = data;
            this.SafeInvoke(i =>
            {
                this.LockedItemsGrid.DataSource = result;
            });

        }

        private async Task LoadCheckedOutDocsData()
        {
            var data = await info.CheckedOutDocs_LoadDataFunc();

            var result = data;
            this.SafeInvoke(i =>
            {
                this.CheckedOutDocsGrid.DataSource = result;
            });

        }
        private async Task LoadSessionsData()
        {
            var data = await info.Sessions_LoadDataFunc();

            var result = data;
            this.SafeInvoke(i =>
            {
                this.SessionsGrid.DataSource = result;
            });

        }


        public void DoKeyDown(KeyEventArgs e)
        {

        }

        /// <summary>
        /// Like the other interface members below, this returns null because the view has no
        /// business object, id column, menu controller or menu provider.
        /// </summary>
        public string GetBusinessObjectGuid()
        {
            return null;
        }

        public string GetIdColumn()
        {
            return null;
        }

        public IMenuActionsController GetMenuActionsController()
        {
            return null;
        }

        public IMenuProvider GetMenuProvider()
        {
            return null;
        }

        /// <summary>
        /// Nothing is restored when no layout was ever saved (Layout is null) or when the layout
        /// control is already disposed; the bytes come from SaveUserSettings.
        /// </summary>
        private void RestoreLayoutSettings()
        {
            if (!this.layoutControl1.IsDisposed && UserSettings.Layout != null)
            {
                layoutControl1.RestoreLayoutFromStream(new MemoryStream(UserSettings.Layout));
            }
        }

        public void ItemRefresh()
        {

        }

        /// <summary>
        /// The parent is docked to fill as well as this control, so the view takes up the parent's
        /// whole area.
        /// </summary>
        public void Show(Control parent)
        {
            parent.Dock = DockStyle.Fill;
            parent.Controls.Add(this);
            this.Dock = System.Windows.Forms.DockStyle.Fill;
        }

        /// <summary>
        /// The settings are saved first, while layoutControl1 is still alive; disposing it before
        /// saving would lose the layout.
        /// </summary>
        public void Close()
        {
            SaveUserSettings();

            Parent = null;
            info.OnCloseAction();
            Dispose();
        }
        /// <summary>
        /// Serialises the current layout into a byte array, stores it on UserSettings and passes
        /// the whole settings object to SaveWidgetSettingsAction.
        /// </summary>
        private void SaveUserSettings()
        {
            using (var stream = new MemoryStream())
            {
                layoutControl1.SaveLayoutToStream(stream);
                stream.Seek(0, SeekOrigin.Begin);
                UserSettings.Layout = stream.ToArray();
            }
            info.SaveWidgetSettingsAction(UserSettings);
        }

        /// <summary>
        /// The default drawing runs first, and the icon is drawn on top of it only in the icon
        /// column; the match is on the column's Name string, so renaming the column in the designer
        /// stops the icon from drawing.
        /// </summary>
        private void gridView1_CustomDrawCell(object sender, RowCellCustomDrawEventArgs e)
        {
            e.DefaultDraw();

            if (e.Column.Name == "gridColumn_Icon")
            {
                var info = (sender as DevExpress.XtraGrid.Views.Grid.GridView).GetRow(e.RowHandle) as CurrentActivityInfo;
                DrawImage(e, info.TypePicture);
            }
        }

        private void gridView2_CustomDrawCell(object sender, RowCellCustomDrawEventArgs e)
        {
            e.DefaultDraw();

            if (e.Column.Name == "gridColumn_LockedIcon")
            {
                var info = (sender as DevExpress.XtraGrid.Views.Grid.GridView).GetRow(e.RowHandle) as LockedItemInfo;
                DrawImage(e, info.TypePicture);
            }
        }
        /// <summary>
        /// Same pattern for the sessions grid, whose rows are SessionInfo and whose icon column is
        /// gridColumn_SessionIcon.
        /// </summary>
        private void gridView4_CustomDrawCell(object sender, RowCellCustomDrawEventArgs e)
        {
            e.DefaultDraw();

            if (e.Column.Name == "gridColumn_SessionIcon")
            {
                var info = (sender as DevExpress.XtraGrid.Views.Grid.GridView).GetRow(e.RowHandle) as SessionInfo;
                DrawImage(e, info.TypePicture);
            }
        }

        /// <summary>
        /// A left click without Shift on the User column opens the session's UniqueID.Id. A right
        /// click shows the terminate menu only when the row's user is not the current user, so the
        /// menu never offers to end your own session.
        /// </summary>
        private void gridView1_RowCellClick(object sender, RowCellClickEventArgs e)
        {
            var session = (sender as DevExpress.XtraGrid.Views.Grid.GridView).GetRow(e.RowHandle) as CurrentActivityInfo;

            if (e.Button == MouseButtons.Left && Control.ModifierKeys != Keys.Shift)
            {
                if (e.Column.Name == "gridColumn_User")
                {
                    info.OpenItemAction(session.UniqueID.Id);
                }
            }
            else if (e.Button == MouseButtons.Right && session.SessionUserId != info.CurrentUserId)
            {
                currentSessionsContextMenuStrip.Show(Control.MousePosition);
            }
        }

        private void gridView2_RowCellClick(object sender, RowCellClickEventArgs e)
        {
            if (e.Button == MouseButtons.Left && Control.ModifierKeys != Keys.Shift)
            {
                // The column picks the id: Record opens LockedItemID and LockedUser opens UserId.
                // Any other column, for example Date, gives a null item and an id of 0. The second
                // switch never touches item in its default branch, and id 0 opens nothing.
                var item = e.Column.Name switch
                {
                    "gridColumn_Record" => (sender as DevExpress.XtraGrid.Views.Grid.GridView).GetRow(e.RowHandle) as LockedItemInfo,
                    "gridColumn_LockedUser" => (sender as DevExpress.XtraGrid.Views.Grid.GridView).GetRow(e.RowHandle) as LockedItemInfo,
                    _ => null,
                };
                var id = e.Column.Name switch
                {
                    "gridColumn_Record" => item.LockedItemID,
                    "gridColumn_LockedUser" => item.UserId,
                    _ => 0,
                };

                if (id != 0)
                {
                    info.OpenItemAction(id);
                }
            }
            else if (e.Button == MouseButtons.Right)
            {
                // The right click ignores the column and the modifier keys, and the unlock menu
                // acts on every selected row.
                lockedItemsContextMenuStrip.Show(Control.MousePosition);
            }
        }

        /// <summary>
        /// Only the User column opens anything, here the row's UserId; this grid has no right-click
        /// menu.
        /// </summary>
        private void gridView4_RowCellClick(object sender, RowCellClickEventArgs e)
        {
            if (e.Button == MouseButtons.Left && Control.ModifierKeys != Keys.Shift)
            {
                var item = e.Column.Name switch
                {
                    "gridColumn_SessionUser" => (sender as DevExpress.XtraGrid.Views.Grid.GridView).GetRow(e.RowHandle) as SessionInfo,
                    _ => null,
                };
                var id = e.Column.Name switch
                {
                    "gridColumn_SessionUser" => item.UserId,
                    _ => 0,
                };

                if (id != 0)
                {
                    info.OpenItemAction(id);
                }
            }
        }

        /// <summary>
        /// Only the Locked by column opens an item, using LockedByUserId; clicking the document
        /// name opens nothing.
        /// </summary>
        private void gridView3_RowCellClick(object sender, RowCellClickEventArgs e)
        {
            if (e.Button == MouseButtons.Left && Control.ModifierKeys != Keys.Shift)
            {
                var item = e.Column.Name switch
                {
                    "gridColumn_CheckedOutDoc_LockedBy" => (sender as DevExpress.XtraGrid.Views.Grid.GridView).GetRow(e.RowHandle) as CheckedOutDocsInfo,
                    _ => null,
                };
                var id = e.Column.Name switch
                {
                    "gridColumn_CheckedOutDoc_LockedBy" => item.LockedByUserId,
                    _ => 0,
                };

                if (id != 0)
                {
                    info.OpenItemAction(id);
                }
            }
        }

        /// <summary>
        /// Centres the image in the cell. For example, a cell at X=100 that is 20 wide, with a
        /// 16-pixel image, gives x = 100 + 10 - 8 = 102. A null image draws nothing, so the cell
        /// keeps only its default content.
        /// </summary>
        private void DrawImage(RowCellCustomDrawEventArgs e, Image img)
        {
            if (img != null)
            {
                var location = new Point(e.Bounds.Location.X + e.Bounds.Width / 2 - img.Width / 2, e.Bounds.Location.Y + e.Bounds.Height / 2 - img.Height / 2);
                e.Cache.DrawImage(img, location);
            }
        }

        /// <summary>
        /// No key handling, the same as DoKeyDown.
        /// </summary>
        public void DoKeyUp(KeyEventArgs e)
        {
        }
    }
}
