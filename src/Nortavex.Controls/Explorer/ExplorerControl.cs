/*
 * Hosts the explorer shell: a navigation view, a scrollable widgets desktop, an optional
 * notification side panel and a status bar that polls for changes. Init must run first because it
 * stores the context, the info and the main menu and builds the navigation and desktop children.
 * InitControls must run next to load categories, desktop groups, the saved layout, notification
 * views, alerts and status items. After that, the Show methods swap visibility between the desktop
 * and navigation children, and ShowNavigationItem is the common path that desktop widgets,
 * favorites, the closed-notification link and ShowView all end in. Most data and behaviour come
 * from delegates on ExplorerControlInfo, each run through ExecuteAsInteractive or
 * ExecuteAsInteractiveAsync to get an IInteractive.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using Nortavex.BW2Client.Extensions;
using Nortavex.BW2Client.Extensions.MenuActions;
using DevExpress.XtraBars;
using DevExpress.XtraLayout;
using DevExpress.XtraEditors;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraLayout.Utils;
using OblaTec.BW2Browser;
using DevExpress.XtraBars.Alerter;
using Nortavex.Utils;
using DevExpress.Utils;
using DevExpress.LookAndFeel;
using Nortavex.Controls.MenuActions.MenuItem;
using Nortavex.Controls.Explorer.NotificationCenter;
using Nortavex.Controls.Explorer.NotificationCenter.UserNotifications;
using Padding = DevExpress.XtraLayout.Utils.Padding;

namespace Nortavex.Controls.Explorer
{
    /// <summary>
    /// Only one of the navigation view and the desktop pair is visible at a time; the notification
    /// panel docks on the right beside whichever is shown, and the status bar docks at the bottom.
    /// </summary>
    internal class ExplorerControl : XtraUserControl
    {
        /// <summary>
        /// Key under which the desktop dock layout is both loaded in InitControls and saved in
        /// SaveUserSettings, so the two must stay equal.
        /// </summary>
        private const string WidgetsDeskUserSettingsKey = "WidgetsDeskUserSettingsInfo";
        /// <summary>
        /// Fixed pixel width of the right-docked notification panel.
        /// </summary>
        private const int NotificationPanelWidth = 320;
        /// <summary>
        /// Position passed to IMainMenu.AddAction when the show-notifications action is inserted.
        /// </summary>
        private const int ShowNotificationsActionIndex = 3;
        /// <summary>
        /// Panel and inactive-tab background; the notification panel's CustomDraw border also uses
        /// it so the border blends into the background.
        /// </summary>
        private readonly Color navigationCenterBackColor = Color.FromArgb(100, 118, 135);
        private readonly Color navigationCenterActiveTabBackColor = Color.FromArgb(255, 255, 255);
        private readonly Color navigationCenterFontColor = Color.FromArgb(255, 255, 255);
        private readonly Color navigationCenterActiveFontColor = Color.FromArgb(0, 0, 0);

        private IInteractiveContext interactiveContext;
        private ExplorerControlInfo info;
        private NavigationView navigationView;
        private XtraScrollableControl desktopFormControl;
        private DesktopForm desktopForm;
        private ICollection<MainMenuCategoryInfo> categories;
        /// <summary>
        /// Open alert windows keyed by ViewItemHashCode; an entry is added when a window opens and
        /// removed from its FormClosing handler, so a second alert with the same hash is ignored
        /// while the first is open.
        /// </summary>
        private readonly IDictionary<long, AlertView> alertViews = new Dictionary<long, AlertView>();
        /// <summary>
        /// Latest count reported by each notification view; the sum drives both the main menu badge
        /// and the overlay icon. Cleared when the control is disposed.
        /// </summary>
        private readonly IDictionary<INotificationView, int> countOfNotifications = new Dictionary<INotificationView, int>();

        /// <summary>
        /// Supplied by InitControls; ShowNavigationGroups calls it to load the groups for a menu
        /// entity, then passes the result to getActiveNavigationGroupFunc to pick the group to
        /// open.
        /// </summary>
        private Func<IInteractive, MainMenuEntity, Task<IEnumerable<NavigationGroupInfo>>> getNavigationGroupsFunc;
        private Func<IInteractive, MainMenuEntity, IEnumerable<NavigationGroupInfo>, NavigationGroupInfo> getActiveNavigationGroupFunc;
        /// <summary>
        /// Loaded once in InitControls; feeds both the desktop widgets and the desktop menu action
        /// pages.
        /// </summary>
        private ICollection<DesktopGroupInfo> desktopGroups;
        /// <summary>
        /// Created in InitStatusBar in the components container, so Dispose releases it with the
        /// other components.
        /// </summary>
        private Timer statusBarTimer;
        /// <summary>
        /// Hash of the last status items rendered; null until the first refresh, so the first
        /// refresh always builds the bar.
        /// </summary>
        private int? statusItemsHashCode;
        private IMainMenu mainMenu;
        /// <summary>
        /// Created only when at least one notification view exists; its BadgeCount is updated in
        /// place and the menu told to redraw.
        /// </summary>
        private MainMenuActionItemInfo showNotificationsAction;
        private LayoutControl notificationCenterLayoutControl;
        /// <summary>
        /// Tracks the selected notification tab so it can be saved; updated by the tab container's
        /// SelectedPageChanged handler.
        /// </summary>
        private int selectedNotificationCenterIndex;
        /// <summary>
        /// Restored visibility preference, applied only when ShowNotificationCenter is called; the
        /// panel itself starts hidden.
        /// </summary>
        private bool notificationCenterVisible;

        public ExplorerControl()
        {
            this.InitializeComponent();
        }

        /// <summary>
        /// Delegates folder reloading to the navigation control with the caller's interactive.
        /// </summary>
        public async Task RefreshNavigationControl(IInteractive interactive)
        {
            await this.navigationView.NavigationControl.SetItemFolders(interactive);
        }

        /// <summary>
        /// Must precede InitControls: it sets the context, info and main menu fields that
        /// InitControls reads, and creates navigationView and desktopForm.
        /// </summary>
        public void Init(IInteractiveContext interactiveContext, ExplorerControlInfo info, MenuItemManager menuItemManager, IMainMenu mainMenu)
        {
            this.interactiveContext = interactiveContext;
            this.info = info;
            this.mainMenu = mainMenu;
            // Navigation is built before the desktop; both start hidden and are docked Fill on
            // this control.
            this.InitNavigationControl(menuItemManager);
            this.InitDesktopForm();

            // Each resize recalculates the favorites list height in the navigation control.
            this.SizeChanged += this.OnSizeChanged;
            this.Disposed += (s, e) =>
            {
                this.countOfNotifications.Clear();
            };
        }

        private IExplorerSkin ExplorerSkin => ContainerFactory.GetItem<IExplorerSkin>();

        /// <summary>
        /// Switches to the desktop view. Returns at once if the desktop is already visible, so the
        /// refresh and the menu action callback run only on a real switch. Otherwise it hides
        /// navigation, shows the scroll host and desktop, refreshes the widgets and hands the
        /// desktop menu pages to the caller.
        /// </summary>
        public void ShowDesktop(Action<IEnumerable<MenuActionsPageInfo>> refreshDesktopMenuActionsPagesAction)
        {
            if (this.desktopForm.Visible)
            {
                return;
            }
            this.navigationView.Visible = false;
            this.desktopFormControl.Visible = true;
            this.desktopForm.Visible = true;
            this.desktopForm.RefreshItems();
            refreshDesktopMenuActionsPagesAction(this.GetDesktopMenuActionsPages());
        }

        /// <summary>
        /// Loads groups for the entity, picks the active group and resolves the item to open, all
        /// in one interactive scope. Visibility is switched only after these awaits complete, so
        /// the desktop stays shown while data loads.
        /// </summary>
        public async Task ShowNavigationGroups(MainMenuEntity entity)
        {
            await this.interactiveContext.ExecuteAsInteractiveAsync(async i =>
            {
                var groups = await this.getNavigationGroupsFunc(i, entity);
                var activeGroup = this.getActiveNavigationGroupFunc(i, entity, groups);
                var item = await this.info.GetActiveItemForShowFunc(i, activeGroup);
                this.desktopFormControl.Visible = false;
                this.desktopForm.Visible = false;
                this.navigationView.Visible = true;
                await this.navigationView.NavigationControl.ShowItem(groups, activeGroup, item);
            });
        }

        /// <summary>
        /// Finds every category whose groups contain the item, flattens all groups of those
        /// categories, and opens the item in the first group that holds it. The groups query is
        /// deferred, so it is enumerated again by First and by ShowItem. First throws
        /// InvalidOperationException if no group contains the item.
        /// </summary>
        public async Task ShowNavigationItem(NavigationItemInfo item)
        {
            var groups = this.categories.Where(c => c.Groups.Any(g => g.Items.Contains(item))).SelectMany(c => c.Groups);
            var group = groups.First(g => g.Items.Contains(item));
            this.desktopFormControl.Visible = false;
            this.desktopForm.Visible = false;
            this.navigationView.Visible = true;
            await this.navigationView.NavigationControl.ShowItem(groups, group, item);
        }

        /// <summary>
        /// Stores the category tree and the two group delegates, then loads desktop groups. Next it
        /// restores the saved desktop layout and initialises the desktop widgets. It then fills
        /// favorites and sets up, in order, notification center, alerts, status bar and the unread
        /// inbox counter. Init must have run first.
        /// </summary>
        public async Task InitControls(ICollection<MainMenuCategoryInfo> categories, Func<IInteractive, MainMenuEntity, Task<IEnumerable<NavigationGroupInfo>>> getNavigationGroupsFunc, Func<IInteractive, MainMenuEntity, IEnumerable<NavigationGroupInfo>, NavigationGroupInfo> getActiveNavigationGroupFunc)
        {
            this.categories = categories;
            this.getNavigationGroupsFunc = getNavigationGroupsFunc;
            this.getActiveNavigationGroupFunc = getActiveNavigationGroupFunc;
            await this.interactiveContext.ExecuteAsInteractiveAsync(async i =>
            {
                this.desktopGroups = (await this.info.GetDesktopGroupsFunc(i)).ToList();
            });
            // Passes LoadUserSettingsAction the settings key, a callback that restores the desktop
            // layout from a stream, and a converter. The converter returns null when the XML
            // deserialises to null or has an empty DockLayout, otherwise a UTF-8 stream of
            // DockLayout. A further callback restores the default layout.
            this.info.LoadUserSettingsAction(WidgetsDeskUserSettingsKey, s => this.desktopForm.RestoreLayoutFromStream(s), settingsXml =>
            {
                var settings = settingsXml.Deserialize<WidgetsDeskUserSettingsInfo>();
                if (settings == null || settings.DockLayout.IsEmpty())
                {
                    return null;
                }
                return XmlUtils.GenerateStreamFromUtf8String(settings.DockLayout);
            }, () => this.desktopForm.RestoreDefaultLayout());
            // If desktopGroups is null the desktop is initialised with no items rather than
            // failing.
            this.desktopForm.Init(this.info.BaseColor, this.info.DesktopNavigationImage, this.info.DesktopRefreshImage, this.desktopGroups?.SelectMany(g => g.Items) ?? Enumerable.Empty<DesktopItemInfo>());
            // Clicking a desktop widget routes to OnDesktopFormNavigationItem, which opens the
            // linked navigation item.
            this.desktopForm.OnNavigationItem += this.OnDesktopFormNavigationItem;
            this.RefreshFavoriteItems();
            // These awaits run one after another; the status bar timer is not started until the
            // first status refresh finishes.
            await this.InitNotificationCenter();
            await this.InitAlertManagement();
            await this.InitStatusBar();
            this.info.InitUnreadInboxEmailsCounter();
        }

        /// <summary>
        /// Opens a non-modal alert for the item unless one with the same ViewItemHashCode is
        /// already open. The current number of open alerts, counting this one, is passed to
        /// ShowItem, e.g. the third open alert is shown with 3.
        /// </summary>
        public void ShowAlertView(AlertViewItem item)
        {
            this.SafeInvoke(c =>
            {
                if (this.alertViews.ContainsKey(item.ViewItemHashCode))
                {
                    return;
                }
                var view = new AlertView();
                view.Init(this.interactiveContext, item);
                // Removing the entry on closing lets a later alert with the same hash open again.
                view.FormClosing += (s, e) =>
                {
                    var form = s as AlertView;
                    this.alertViews.Remove(form.ViewItemHashCode);
                };
                this.alertViews.Add(item.ViewItemHashCode, view);
                view.ShowItem(this.FindForm(), this.alertViews.Count);
            }, true);
        }

        public void DoKeyDown(KeyEventArgs args)
        {
            this.navigationView.NavigationControl.DoKeyDown(args);
        }

        public void DoKeyUp(KeyEventArgs args)
        {
            this.navigationView.NavigationControl.DoKeyUp(args);
        }

        /// <summary>
        /// Persists navigation splitter and width, the desktop dock layout under
        /// WidgetsDeskUserSettingsKey, and the notification panel state.
        /// </summary>
        public void SaveUserSettings()
        {
            this.navigationView.NavigationControl.SavePositionSplitterItemFolders();
            this.navigationView.NavigationControl.SaveNavigationWidth();
            this.info.SaveUserSettingsAction(WidgetsDeskUserSettingsKey, stream => this.desktopForm.SaveLayoutToStream(stream));
            this.SaveNotificationCenterUserSettings();
        }

        /// <summary>
        /// Rebuilds the favorites list from every item flagged IsFavorite across all categories and
        /// groups.
        /// </summary>
        public void RefreshFavoriteItems()
        {
            this.SafeInvoke(c =>
            {
                this.interactiveContext.ExecuteAsInteractive(i =>
                {
                    // The query is deferred: GetFavoriteItemOrderFunc runs for each favorite only
                    // when SetFavorites enumerates it, inside this interactive scope. Each
                    // OpenAction opens its item through ShowNavigationItem.
                    var items = this.categories.SelectMany(category => category.Groups, (category, groupItem) => new { category, groupItem })
                                                                        .SelectMany(a => a.groupItem.Items, (a, item) => new { a.category, a.groupItem, item })
                                                                        .Where(a => a.item.IsFavorite)
                                                                        .Select(a => new FavoriteItemInfo()
                                                                        {
                                                                            NavigationItem = a.item,
                                                                            Order = this.info.GetFavoriteItemOrderFunc(i, a.item.Id),
                                                                            OpenAction = async () => await this.ShowNavigationItem(a.item)
                                                                        });
                    // Detached while favorites are set so any order-change events raised by
                    // SetFavorites are not sent to SaveFavoritesOrderAction. The finally block
                    // reattaches it even if SetFavorites throws, and this detach-then-attach also
                    // keeps at most one subscription.
                    this.navigationView.NavigationControl.OnFavoriteOrderChanged -= this.OnNavigationControlFavoriteOrderChanged;
                    try
                    {
                        this.navigationView.NavigationControl.SetFavorites(this.info.FavoritesLayout, items);
                    }
                    finally
                    {
                        this.navigationView.NavigationControl.OnFavoriteOrderChanged += this.OnNavigationControlFavoriteOrderChanged;
                    }
                });
            }, true);
        }

        private void OnSizeChanged(object sender, EventArgs e)
        {
            this.navigationView.NavigationControl.SetFavoritesControlHeigth();
        }

        /// <summary>
        /// async void because it is an event handler; passes the new id order to
        /// SaveFavoritesOrderAction within an interactive scope.
        /// </summary>
        private async void OnNavigationControlFavoriteOrderChanged(ICollection<long> ids)
        {
            await this.interactiveContext.ExecuteAsInteractiveAsync(async i =>
            {
                await this.info.SaveFavoritesOrderAction(i, ids);
            });
        }

        /// <summary>
        /// Creates the Fill-docked, hidden navigation view and passes it a NavigationControlInfo
        /// built from the matching delegates and images on info.
        /// </summary>
        private void InitNavigationControl(MenuItemManager menuItemManager)
        {
            this.navigationView = new NavigationView();
            this.navigationView.Dock = DockStyle.Fill;
            this.navigationView.Parent = this;
            this.navigationView.Visible = false;
            var navigationInfo = new NavigationControlInfo()
            {
                FullCollapseFoldersInfo = this.info.FullCollapseFoldersInfo,
                FullExpandFoldersInfo = this.info.FullExpandFoldersInfo,
                CollapseFolderInfo = this.info.CollapseFolderInfo,
                ExpandFolderInfo = this.info.ExpandFolderInfo,
                BaseColor = this.info.BaseColor,
                ActiveGroupChangeAction = this.info.ActiveGroupChangeAction,
                GetActiveItemForShowFunc = this.info.GetActiveItemForShowFunc,
                GetViewForShowFunc = this.info.GetViewForShowFunc,
                GetNavigationItemActionsFunc = this.info.GetNavigationItemActionsFunc,
                SetFolderViewForShowAction = this.info.SetFolderViewForShowAction,
                SetFolderAction = this.info.SetFolderAction,
                GetNavigationItemFolderMenuItemsFunc = this.info.GetNavigationItemFolderMenuItemsFunc,
                InitNavigationItemsAction = this.info.InitNavigationItemsAction,
                GetItemFoldersFunc = this.info.GetItemFoldersFunc,
                LoadNavigationWidthFunc = this.info.LoadNavigationWidthFunc,
                SaveNavigationWidthAction = this.info.SaveNavigationWidthAction,
                LoadFolderSplitterPositionFunc = this.info.LoadFolderSplitterPositionFunc,
                SaveFolderSplitterPositionAction = this.info.SaveFolderSplitterPositionAction
            };
            this.navigationView.NavigationControl.Init(this.interactiveContext, navigationInfo, menuItemManager);
        }

        /// <summary>
        /// Does nothing when no notification views existed at start-up. It saves the panel's actual
        /// Visible state, not notificationCenterVisible, together with the last selected tab index.
        /// </summary>
        private void SaveNotificationCenterUserSettings()
        {
            if (this.notificationCenterLayoutControl == null)
            {
                return;
            }
            this.interactiveContext.ExecuteAsInteractive(i =>
            {
                this.info.SaveNotificationCenterUserSettingsAction(i, new NotificationCenterUserSettings()
                {
                    Visible = this.notificationCenterLayoutControl.Visible,
                    SelectedItemIndex = this.selectedNotificationCenterIndex
                });
            });
        }

        /// <summary>
        /// Builds the right-hand notification panel with one tab per notification view. When there
        /// are no views it returns before creating the panel or the menu action, which leaves
        /// notificationCenterLayoutControl null. The other notification methods check for that
        /// null.
        /// </summary>
        private async Task InitNotificationCenter()
        {
            ICollection<INotificationView> views = null;
            NotificationCenterUserSettings userSettings = null;
            await this.interactiveContext.ExecuteAsInteractiveAsync(async i =>
            {
                views = (await this.info.GetNotificationViewsFunc(i)).ToList();
                userSettings = await this.info.LoadNotificationCenterUserSettingsFunc(i);
            });
            // If the list is empty, userSettings is never read below.
            if (views.IsEmpty())
            {
                return;
            }
            // The menu action is added before any tab exists, so the badge starts from an empty
            // count and is hidden.
            this.InitMainMenuBadge();

            this.notificationCenterLayoutControl = new LayoutControl();
            // BeginUpdate batches all layout changes; the finally block ends the update even if a
            // view fails to build its control.
            this.notificationCenterLayoutControl.BeginUpdate();
            try
            {
                this.notificationCenterLayoutControl.Dock = DockStyle.Right;
                this.notificationCenterLayoutControl.Parent = this;
                this.notificationCenterLayoutControl.Width = NotificationPanelWidth;
                this.notificationCenterLayoutControl.Padding = new System.Windows.Forms.Padding(0);
                this.notificationCenterLayoutControl.Root.GroupBordersVisible = false;
                this.notificationCenterLayoutControl.Root.Padding = new Padding(0);
                this.notificationCenterLayoutControl.LookAndFeel.Style = LookAndFeelStyle.UltraFlat;
                this.notificationCenterLayoutControl.LookAndFeel.UseDefaultLookAndFeel = false;

                this.notificationCenterLayoutControl.BackColor = this.navigationCenterBackColor;
                this.notificationCenterLayoutControl.OptionsFocus.AllowFocusTabbedGroups = false;
                this.notificationCenterLayoutControl.AllowCustomization = false;
                // The panel starts hidden whatever the saved setting says;
                // notificationCenterVisible holds the saved value until ShowNotificationCenter
                // applies it.
                this.notificationCenterLayoutControl.Visible = false;
                this.notificationCenterVisible = userSettings.Visible;

                var container = this.notificationCenterLayoutControl.AddTabbedGroup();
                container.TextLocation = DevExpress.Utils.Locations.Bottom;
                container.Padding = new Padding(0);
                container.Spacing = new Padding(0);
                container.HeaderAutoFill = DefaultBoolean.True;
                // Keeps the selected tab index current so SaveNotificationCenterUserSettings can
                // store it.
                container.SelectedPageChanged += (s, e) =>
                {
                    this.selectedNotificationCenterIndex = container.SelectedTabPageIndex;
                };
                container.AppearanceTabPage.Header.BackColor = this.navigationCenterBackColor;
                container.AppearanceTabPage.Header.Options.UseBackColor = true;
                container.AppearanceTabPage.Header.BorderColor = Color.Transparent;
                container.AppearanceTabPage.Header.Options.UseBorderColor = true;
                container.AppearanceTabPage.Header.ForeColor = this.navigationCenterFontColor;
                container.AppearanceTabPage.Header.Options.UseForeColor = true;
                container.AppearanceTabPage.Header.FontSizeDelta = 2;

                container.AppearanceTabPage.HeaderActive.BackColor = this.navigationCenterActiveTabBackColor;
                container.AppearanceTabPage.HeaderActive.Options.UseBackColor = true;
                container.AppearanceTabPage.HeaderActive.BorderColor = Color.Transparent;
                container.AppearanceTabPage.HeaderActive.Options.UseBorderColor = true;
                container.AppearanceTabPage.HeaderActive.ForeColor = this.navigationCenterActiveFontColor;
                container.AppearanceTabPage.HeaderActive.Options.UseForeColor = true;
                container.AppearanceTabPage.HeaderActive.FontSizeDelta = 2;

                container.AppearanceItemCaption.BackColor = this.navigationCenterBackColor;
                container.AppearanceItemCaption.Options.UseBackColor = true;
                container.AppearanceItemCaption.BorderColor = Color.Transparent;
                container.AppearanceItemCaption.Options.UseBorderColor = true;
                container.AppearanceItemCaption.ForeColor = this.navigationCenterFontColor;
                container.AppearanceItemCaption.Options.UseForeColor = true;
                container.AppearanceItemCaption.FontSizeDelta = 2;

                container.AppearanceGroup.BackColor = this.navigationCenterBackColor;
                container.AppearanceGroup.Options.UseBackColor = true;
                container.AppearanceGroup.BorderColor = Color.Transparent;
                container.AppearanceGroup.Options.UseBorderColor = true;
                container.AppearanceGroup.ForeColor = this.navigationCenterFontColor;
                container.AppearanceGroup.FontSizeDelta = 2;
                container.AppearanceGroup.Options.UseForeColor = true;

                // After default drawing, strokes a 4-pixel line in the panel background colour
                // along four points built from the X, Y, Width and Height of the border bounds.
                container.CustomDraw += (s, e) =>
                {
                    e.DefaultDraw();
                    using (var pen = new Pen(this.navigationCenterBackColor, 4))
                    {
                        Point point0 = new Point(e.ViewInfo.BorderInfo.Bounds.X, e.ViewInfo.BorderInfo.Bounds.Y),
                              point1 = new Point(e.ViewInfo.BorderInfo.Bounds.X, e.ViewInfo.BorderInfo.Bounds.Height),
                              point2 = new Point(e.ViewInfo.BorderInfo.Bounds.Width, e.ViewInfo.BorderInfo.Bounds.Height),
                              point3 = new Point(e.ViewInfo.BorderInfo.Bounds.Width, e.ViewInfo.BorderInfo.Bounds.Y);
                        e.Cache.DrawLine(pen, point0, point1);
                        e.Cache.DrawLine(pen, point1, point2);
                        e.Cache.DrawLine(pen, point2, point3);
                        e.Cache.DrawLine(pen, point3, point0);
                    }
                };

                // Tabs are added in the order the views were returned, so the saved
                // SelectedItemIndex refers to that order.
                foreach (var view in views)
                {
                    var tabPage = container.AddTabPage();
                    tabPage.GroupBordersVisible = false;
                    tabPage.Padding = new Padding(0);
                    tabPage.Spacing = new Padding(0);
                    // The callback receives each new notification count c from the view. It runs
                    // through the panel's SafeInvoke, stores the count, retitles the tab,
                    // refreshes the menu badge and sends the total of all views to
                    // UpdateOverlayIconAction.
                    var control = await view.GetControl(this.interactiveContext, c =>
                    {
                        this.notificationCenterLayoutControl.SafeInvoke(h =>
                        {
                            this.countOfNotifications[view] = c;
                            tabPage.Text = view.Text;
                            // For a view titled Tasks with c = 3 the tab reads Tasks (3); with c =
                            // 0 it reads just Tasks.
                            tabPage.Text = c > 0 ? $"{view.Text} ({c})" : view.Text;
                            this.UpdateMainMenuBadge();
                            this.info.UpdateOverlayIconAction(this.countOfNotifications.Values.Sum());
                        }, true);
                    });
                    var item = tabPage.AddItem("  " + view.Text, control);
                    item.TextLocation = DevExpress.Utils.Locations.Right;
                    item.TextAlignMode = DevExpress.XtraLayout.TextAlignModeItem.CustomSize;
                    item.TextToControlDistance = 10;

                    // Only user-notification views also get a bottom-left link that opens the
                    // closed notifications view.
                    if (view.Info is UserNotificationsNotificationViewInfo)
                    {
                        var linkControl = new ClosedNotificationLinkControl(this.info.ClosedNotificationTranslation);
                        linkControl.HyperlinkClick += this.OnClosedNotificationLinkClick;
                        var linkItem = tabPage.AddItem();
                        linkItem.TextVisible = false;
                        linkItem.Control = linkControl;
                        linkItem.ContentVertAlignment = DevExpress.Utils.VertAlignment.Bottom;
                        linkItem.ContentHorzAlignment = DevExpress.Utils.HorzAlignment.Near;
                    }
                }
                // A saved index is applied only while it is within range; with two tabs a saved
                // index of 2 is ignored and the default tab stays selected.
                if (userSettings.SelectedItemIndex < container.TabPages.Count)
                {
                    container.SelectedTabPageIndex = userSettings.SelectedItemIndex;
                }
            }
            finally
            {
                this.notificationCenterLayoutControl.EndUpdate();
            }
        }

        /// <summary>
        /// Applies the restored visibility preference; does nothing when no notification views
        /// exist.
        /// </summary>
        internal void ShowNotificationCenter()
        {
            if (this.notificationCenterLayoutControl == null)
            {
                return;
            }
            this.notificationCenterLayoutControl.Visible = this.notificationCenterVisible;
        }

        /// <summary>
        /// Resolves viewId first against categories and their groups and shows that entity's
        /// navigation groups; then checks items by Id and opens a match. If both an entity and an
        /// item share the id, both run in turn and the item is shown last. Unknown ids do nothing.
        /// </summary>
        public async void ShowView(long viewId)
        {
            var mainMenuView = this.categories.Concat<MainMenuEntity>(this.categories.SelectMany(c => c.Groups)).Where(view => view.Id == viewId).FirstOrDefault();
            if (mainMenuView != null)
            {
                await this.ShowNavigationGroups(mainMenuView);
            }
            var content = this.categories.SelectMany(c => c.Groups.SelectMany(g => g.Items.Where(x => x.Id == viewId))).FirstOrDefault();
            if (content != null)
            {
                await this.ShowNavigationItem(content);
            }
        }

        public async Task ReloadView()
        {
            await this.navigationView.NavigationControl.ReloadItem();
        }

        /// <summary>
        /// Opens the first navigation item whose BusinessObjectId equals ClosedNotificationViewId,
        /// or does nothing when none exists.
        /// </summary>
        private async void OnClosedNotificationLinkClick(object sender, HyperlinkClickEventArgs e)
        {
            var navigationItem = this.categories.SelectMany(c => c.Groups.SelectMany(g => g.Items.Where(x => x.BusinessObjectId == this.info.ClosedNotificationViewId))).FirstOrDefault();
            if (navigationItem == null)
            {
                return;
            }
            await this.ShowNavigationItem(navigationItem);
        }

        /// <summary>
        /// Registers the toggle action for the notification panel at ShowNotificationsActionIndex.
        /// The action flips panel visibility inside BeginUpdate and EndUpdate. BadgeCount is null
        /// when the total is zero or less, so no badge shows; otherwise it is the total, e.g.
        /// counts 2 and 5 give 7.
        /// </summary>
        private void InitMainMenuBadge()
        {
            var countOfNotifications = this.countOfNotifications.Values.Sum();
            this.showNotificationsAction = new MainMenuActionItemInfo()
            {
                Key = nameof(this.showNotificationsAction),
                Text = this.info.ShowNotificationsActionInfo.Text,
                Image = this.info.ShowNotificationsActionInfo.Image,
                Action = async i =>
                {
                    this.notificationCenterLayoutControl.BeginUpdate();
                    try
                    {
                        this.notificationCenterLayoutControl.Visible = !this.notificationCenterLayoutControl.Visible;
                    }
                    finally
                    {
                        this.notificationCenterLayoutControl.EndUpdate();
                    }
                    await Task.CompletedTask;
                },
                BadgeCount = countOfNotifications <= 0 ? (int?)null : countOfNotifications
            };
            this.mainMenu.AddAction(ShowNotificationsActionIndex, this.showNotificationsAction);
        }

        /// <summary>
        /// Recomputes the total on each count change; a total of 0 clears the badge by setting null
        /// before the menu redraws its badges.
        /// </summary>
        private void UpdateMainMenuBadge()
        {
            var countOfNotifications = this.countOfNotifications.Values.Sum();
            this.showNotificationsAction.BadgeCount = countOfNotifications <= 0 ? (int?)null : countOfNotifications;
            this.mainMenu.RefreshBadges();
        }

        private async Task InitAlertManagement()
        {
            await this.interactiveContext.ExecuteAsInteractiveAsync(async i =>
            {
                await this.info.InitNotificationServiceAction(i);
            });
        }

        /// <summary>
        /// Wraps the desktop in a scrollable host whose AutoScrollMinSize is
        /// DesktopForm.DesktopMinimumSize, so scrollbars appear once the control is smaller than
        /// that size. Both start hidden until ShowDesktop.
        /// </summary>
        private void InitDesktopForm()
        {
            this.desktopFormControl = new XtraScrollableControl();
            this.desktopFormControl.Dock = DockStyle.Fill;
            this.desktopFormControl.Parent = this;
            this.desktopFormControl.AutoScroll = true;
            this.desktopFormControl.AutoScrollMinSize = DesktopForm.DesktopMinimumSize;
            this.desktopFormControl.Visible = false;
            this.desktopForm = new DesktopForm();
            this.desktopForm.Dock = DockStyle.Fill;
            this.desktopForm.Visible = false;
            this.desktopFormControl.AddControl(this.desktopForm);
        }

        /// <summary>
        /// The timer is created stopped; the first RefreshStatusItems call starts it in its finally
        /// block, and every later tick does the same.
        /// </summary>
        private async Task InitStatusBar()
        {
            this.statusBarTimer = new Timer(this.components);
            this.statusBarTimer.Interval = 1000;
            // The tick handler is async void; each run stops the timer first, so ticks do not
            // overlap a refresh still awaiting status items.
            this.statusBarTimer.Tick += async (s, e) => await this.RefreshStatusItems();
            await this.RefreshStatusItems();
        }

        /// <summary>
        /// Fetches status items, skips rebuilding when nothing relevant changed, otherwise clears
        /// and recreates all bar items. The timer stays stopped for the whole refresh and restarts
        /// one second after it ends, including on the early return and on exceptions.
        /// </summary>
        private async Task RefreshStatusItems()
        {
            this.barManager.BeginUpdate();
            this.statusBarTimer.Stop();
            try
            {
                var infos = new List<StatusBarItemInfo>();
                await this.interactiveContext.ExecuteAsInteractiveAsync(async i =>
                {
                    infos.AddRange(await this.info.GetStatusItemsFunc(i));
                });
                // Each item's hash combines its Text, Hint, Image and ProgressPercent hashes with
                // XOR, with 0 for null parts. ClickAction is not part of the hash, so a change in
                // it alone does not rebuild the bar.
                var hashCode = infos.GetItemsHashCode(i => (i.Text?.GetHashCode() ?? 0) ^ (i.Hint?.GetHashCode() ?? 0) ^ (i.Image?.GetHashCode() ?? 0) ^ (i.ProgressPercent?.GetHashCode() ?? 0));
                if (this.statusItemsHashCode == hashCode)
                {
                    return;
                }
                this.statusItemsHashCode = hashCode;
                // Items are rebuilt from scratch, so click handlers attached below belong only to
                // the current set.
                this.barManager.Items.Clear();
                foreach (var info in infos)
                {
                    BarItem item = null;
                    // An item with ProgressPercent becomes a 200-pixel percent progress bar
                    // captioned with its text; any other item becomes a plain button.
                    if (info.ProgressPercent != null)
                    {
                        var barEditItem = new BarEditItem(this.barManager, new RepositoryItemProgressBar() { PercentView = true });
                        barEditItem.Caption = info.Text;
                        barEditItem.EditValue = info.ProgressPercent.Value;
                        barEditItem.EditWidth = 200;
                        item = barEditItem;
                    }
                    else
                    {
                        item = new BarButtonItem(this.barManager, info.Text);
                    }
                    item.AllowHtmlText = DefaultBoolean.True;
                    item.ImageOptions.Image = info.Image;
                    item.Hint = info.Hint;
                    // Caption with glyph is used only when there is caption text; otherwise the
                    // item keeps its default paint style.
                    if (!item.Caption.IsEmpty())
                    {
                        item.PaintStyle = BarItemPaintStyle.CaptionGlyph;
                    }
                    if (info.ClickAction != null)
                    {
                        // Each handler captures its own info, so clicking runs that item's
                        // ClickAction in a fresh interactive scope.
                        item.ItemClick += async (s, e) => await this.interactiveContext.ExecuteAsInteractiveAsync(async i => await info.ClickAction(i));
                    }
                    this.statusBar.AddItem(item);
                }
                // Lets the current explorer skin adjust the status bar after each rebuild.
                this.ExplorerSkin.OnRefreshStatusBarItems(this.statusBar);
            }
            finally
            {
                this.barManager.EndUpdate();
                this.statusBarTimer.Start();
            }
        }

        /// <summary>
        /// async void event handler from the desktop form; opens the widget's linked navigation
        /// item.
        /// </summary>
        private async void OnDesktopFormNavigationItem(DesktopItemInfo info)
        {
            await this.interactiveContext.ExecuteAsInteractiveAsync(async i =>
            {
                await this.ShowNavigationItem(info.NavigationItem);
            });
        }

        /// <summary>
        /// Yields a single ribbon page of desktop widget actions. URIs nest by backslash: page
        /// WidgetsPageText, group WidgetsPageText\Items, then one level per desktop group and per
        /// item. A group named Sales with item Orders gives WidgetsPageText\Items\Sales\Orders.
        /// </summary>
        private IEnumerable<MenuActionsPageInfo> GetDesktopMenuActionsPages()
        {
            const string mainPageName = "WidgetsPageText";
            const string groupName = "Items";
            var groupURI = $"{mainPageName}\\{groupName}";
            yield return new MenuActionsPageInfo()
            {
                URI = mainPageName,
                Text = this.info.WidgetsPageText,
                Groups = new Dictionary<string, MenuActionsGroupInfo>()
                {
                    { groupName, this.CreateMenuActionGroup(groupName, groupURI) }
                }
            };
        }

        private MenuActionsGroupInfo CreateMenuActionGroup(string groupName, string groupURI)
        {
            var groupItem = new MenuActionsGroupInfo();
            groupItem.URI = groupURI;
            groupItem.Text = groupName;
            // Links are keyed by group text, so two desktop groups with the same Text make
            // ToDictionary throw ArgumentException.
            groupItem.Links = this.desktopGroups.Select(g =>
            {
                var uri = $"{groupURI}\\{g.Text}";
                return this.CreateMenuActionSubInfo(g, uri);
            }).ToDictionary(i => i.Text, i => (IMenuActionsItemLink)i);
            return groupItem;
        }

        private MenuActionsSubInfo CreateMenuActionSubInfo(DesktopGroupInfo group, string uri)
        {
            var subItem = new MenuActionsSubInfo();
            subItem.URI = uri;
            subItem.Text = group.Text;
            subItem.Image = group.Image;
            // Keyed by item text; duplicate item texts within one group throw in ToDictionary.
            subItem.Links = group.Items.Select(i => this.CreateMenuActionButton(i, uri)).ToDictionary(i => i.Text, i => (IMenuActionsItemLink)i);
            return subItem;
        }

        private MenuActionsButtonInfo CreateMenuActionButton(DesktopItemInfo item, string uri)
        {
            var button = new MenuActionsButtonInfo();
            button.URI = uri + "\\" + item.Text;
            button.Text = item.Text;
            button.Image = item.Image;
            // The button makes the widget with this ItemGuid visible on the desktop and marks the
            // item visible; it does not switch to the desktop view.
            button.Action = async (IInteractive interactive, string k) =>
            {
                this.desktopForm.ShowItem(item.ItemGuid);
                item.IsVisible = true;
                await Task.CompletedTask;
            };
            return button;
        }

        #region Component Designer generated code

        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private IContainer components = null;
        /// <summary>
        /// Owns the status bar; RefreshStatusItems clears and refills its items.
        /// </summary>
        private BarManager barManager;
        private Bar statusBar;

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            // Disposing components also disposes the bar manager and the status bar timer, which
            // were created inside that container.
            if (disposing && (this.components != null))
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.barManager = new BarManager(this.components);
            this.statusBar = new Bar();

            ((System.ComponentModel.ISupportInitialize)this.barManager).BeginInit();
            this.SuspendLayout();

            this.barManager.AllowCustomization = false;
            this.barManager.AllowQuickCustomization = false;
            this.barManager.AllowShowToolbarsPopup = false;
            this.barManager.Bars.AddRange(new Bar[] { this.statusBar });
            this.barManager.Form = this;
            this.barManager.MaxItemId = 2;
            this.barManager.StatusBar = this.statusBar;

            this.statusBar.BarAppearance.Hovered.BackColor = Color.LightGray;
            this.statusBar.BarAppearance.Hovered.Options.UseBackColor = true;
            this.statusBar.BarName = "Status bar";
            this.statusBar.CanDockStyle = DevExpress.XtraBars.BarCanDockStyle.Bottom;
            this.statusBar.DockCol = 0;
            this.statusBar.DockRow = 0;
            this.statusBar.DockStyle = DevExpress.XtraBars.BarDockStyle.Bottom;
            this.statusBar.OptionsBar.AllowQuickCustomization = false;
            this.statusBar.OptionsBar.DisableCustomization = true;
            this.statusBar.OptionsBar.DrawBorder = false;
            this.statusBar.OptionsBar.DrawDragBorder = false;
            this.statusBar.OptionsBar.UseWholeRow = true;
            this.statusBar.Text = "Status bar";

            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.LookAndFeel.SkinName = "Office 2013";
            this.LookAndFeel.UseDefaultLookAndFeel = false;
            this.Name = nameof(ExplorerControl);
            this.Size = new System.Drawing.Size(845, 542);
            ((System.ComponentModel.ISupportInitialize)this.barManager).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
        #endregion

        #endregion
    }
}
