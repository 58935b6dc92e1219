/*
 * Hosts the main application window: a tile menu at the top, a ribbon-style action bar below it
 * and an explorer area filling the rest, all driven by callbacks and events supplied in an
 * ExplorerInfo. Init must run first. It wires info's events to UI updates, copies info's delegates
 * into the explorer control's configuration and hooks click handling across the control tree.
 * GetHostFormWithSettings then runs InitFormSettings, which loads window settings, title, icon and
 * the main menu, then selects the active menu item or shows the desktop. On closing, the form asks
 * info whether it may close, closes other top-level forms and saves window and user settings.
 */
namespace Nortavex.Controls.Explorer
{
    using OblaTec.BW2Browser;
    using OblaTec.BW2Global;
    using DevExpress.LookAndFeel;
    using DevExpress.Skins.XtraForm;
    using DevExpress.Utils;
    using DevExpress.Utils.Menu;
    using DevExpress.Utils.Taskbar;
    using DevExpress.XtraBars;
    using DevExpress.XtraBars.Navigation;
    using DevExpress.XtraBars.Ribbon;
    using DevExpress.XtraEditors;
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Drawing;
    using System.Linq;
    using System.Threading.Tasks;
    using System.Windows.Forms;
    using TooltipComponent;
    using Nortavex.BW2Client.Extensions;
    using Nortavex.BW2Client.Extensions.MenuActions;
    using Nortavex.Controls.MenuActions;
    using Nortavex.Controls.MenuActions.MenuItem;
    using Nortavex.Controls.Style;
    using Nortavex.Utils;

    internal class ExplorerForm : XtraForm, IExplorerView, IFormHost
    {
        /// <summary>
        /// Opacity values chosen by OnOpacityChanged: 0.85 while info reports transparency, 1
        /// otherwise.
        /// </summary>
        private const double Opacity100Percent = 1;
        private const double Opacity85Percent = .85;
        private ExplorerInfo info;
        private MainMenuInfo mainMenu;
        private readonly IInteractiveContext interactiveContext;
        /// <summary>
        /// OnKeyDown sets this for keys other than Ctrl+F, and OnKeyUp clears it. A key-up
        /// therefore reaches the explorer control only after a key-down was also forwarded to it.
        /// </summary>
        private bool isKeyPressed;
        /// <summary>
        /// Null until InitFormSettings loads it. It is updated by layout changes, and on close it
        /// is written back and saved; that save is skipped while it is null.
        /// </summary>
        private ExplorerSettings ExplorerSettings;
        private ExplorerControlInfo explorerControlInfo;
        /// <summary>
        /// Set when GetMainMenuFunc throws during InitFormSettings. It makes InitFormSettings close
        /// the form, and it makes OnFormClosing return at once without asking, closing other forms
        /// or saving.
        /// </summary>
        private bool hasMainMenuInitializationError;

        /// <summary>
        /// Colors applied in Init to the home button, the tile menu and its drop-downs.
        /// </summary>
        private readonly Color homeButtonBackColor = Color.White;
        private readonly Color tileMenuBackColor = Color.FromArgb(100, 118, 135);
        private readonly Color tileSecondaryDropDownItemForeColor = Color.White;
        private readonly Color tileSecondaryDropDownBackColor = Color.FromArgb(224, 224, 224);
        public ExplorerForm()
        {
            InitializeComponent();
            // Resolved once per form. Init registers the form with it and disposes it with the
            // form, and user-triggered callbacks run through it.
            this.interactiveContext = ContainerFactory.GetItem<IInteractiveContext>();
        }

        public Form GetHostForm()
        {
            return this;
        }

        /// <summary>
        /// mainMenu is assigned only after InitFormSettings awaits GetMainMenuFunc. It stays null
        /// until that call completes, and stays null for good if the call throws.
        /// </summary>
        public Form GetHostFormWithSettings()
        {
            if (this.mainMenu == null)
            {
                this.InitFormSettings();
            }

            return this;
        }

        public IRibbon GetRibbon()
        {
            return this.menuActionsControl;
        }

        /// <summary>
        /// Resolved from the container on every access; read only by CreateFormBorderPainter.
        /// </summary>
        private IExplorerSkin ExplorerSkin
        {
            get
            {
                return ContainerFactory.GetItem<IExplorerSkin>();
            }
        }

        /// <summary>
        /// Must be called before GetHostFormWithSettings, since InitFormSettings and the close path
        /// read info and rely on the handlers registered here.
        /// </summary>
        public void Init(ExplorerInfo info)
        {
            SkinConfiguration.Init(info.BaseColor);
            this.interactiveContext.SetComponent(this);
            // Ties the interactive context's lifetime to the form's.
            this.Disposed += (s, e) =>
            {
                this.interactiveContext?.Dispose();
            };
            this.info = info;
            // Initial caption; SetTitle replaces it with GetTitleFunc's result when
            // InitFormSettings runs.
            this.Text = "Nortavex Prime Application";
            info.OnTitleChanged += OnTitleChanged;
            info.OnIconChanged += OnIconChanged;
            info.OnOpacityChanged += OnOpacityChanged;
            this.Icon = info.Icon;
            // KeyPreview routes keys to this form's OnKeyDown and OnKeyUp before the focused child
            // sees them. The Ctrl+F shortcut and key forwarding depend on this.
            this.KeyPreview = true;
            TaskbarAssistant.Default.Assign(this);
            this.desktopNavButton.ImageOptions.Image = info.HomeImage;
            this.desktopNavButton.ElementClick += this.OnDesktopNavButtonClick;
            this.desktopNavButton.Appearance.BackColor = homeButtonBackColor;
            this.mainMenuControl.Appearance.BackColor = tileMenuBackColor;
            this.mainMenuControl.OptionsPrimaryDropDown.AppearanceItem.Normal.BackColor = tileMenuBackColor;
            this.mainMenuControl.OptionsSecondaryDropDown.AppearanceItem.Normal.BackColor = tileMenuBackColor;
            this.mainMenuControl.OptionsSecondaryDropDown.AppearanceItem.Normal.ForeColor = tileSecondaryDropDownItemForeColor;
            this.mainMenuControl.OptionsSecondaryDropDown.BackColor = tileSecondaryDropDownBackColor;

            // Handles right-clicks on the home button only: the three guards drop other mouse
            // buttons, clicks outside buttons and clicks on other buttons.
            this.mainMenuControl.MouseUp += (s, e) =>
            {
                if (e.Button != MouseButtons.Right)
                {
                    return;
                }

                TileNavPaneHitInfo hitInfo = this.mainMenuControl.CalcHitInfo(e.Location);
                if (!hitInfo.InButton)
                {
                    return;
                }

                if (hitInfo.ButtonInfo.Element != this.desktopNavButton)
                {
                    return;
                }

                ICollection<MenuItemInfo> popupItems = null;
                this.interactiveContext.ExecuteAsInteractive(i =>
                {
                    // The ?. leaves popupItems null when the callback returns null; otherwise the
                    // items are copied into a list.
                    popupItems = info.GetHomePopupItemsFunc.Invoke(i)?.ToList();
                });

                if (popupItems.IsEmpty())
                {
                    return;
                }

                DXPopupMenu popupMenu = new DXPopupMenu();
                foreach (MenuItemInfo popupItem in popupItems)
                {
                    DXMenuItem popupMenuItem = new DXMenuItem(popupItem.Text);
                    popupMenuItem.ImageOptions.Image = popupItem.Image;
                    // Each entry captures its own popupItem. It runs that item's action through
                    // the context, then hides and disposes the whole popup.
                    popupMenuItem.Click += async (x, y) =>
                        await this.interactiveContext.ExecuteAsInteractiveAsync(async i =>
                        {
                            await popupItem.Action.Invoke(i);
                            popupMenu.HidePopup();
                            popupMenu.Dispose();
                            popupMenu = null;
                        });
                    popupMenu.Items.Add(popupMenuItem);
                }

                // Shows the popup at the mouse-up point in mainMenuControl coordinates, using that
                // control's look and feel.
                MenuManagerHelper.ShowMenu(popupMenu, this.mainMenuControl.LookAndFeel, null, this.mainMenuControl, e.Location);
            };
            // Create actions added to or removed from info are mirrored into the tile menu through
            // SafeInvoke, like the other info-driven UI updates.
            this.info.OnAddedCreateAction += (i, k) =>
            {
                this.SafeInvoke(c => this.mainMenuControl.AddGroupedAction(i, k));
            };
            this.info.OnRemovedCreateAction += (k, g) =>
            {
                this.SafeInvoke(c => this.mainMenuControl.RemoveGroupedAction(k, g));
            };

            // The ribbon receives the context before MenuItemManager wraps it with the page source
            // and the folder expand/collapse infos.
            this.menuActionsControl.Init(this.interactiveContext);
            MenuItemManager menuActionsMenuItemManager = new MenuItemManager(this.menuActionsControl, info.GetMenuActionsPagesFunc, info.FullCollapseFoldersInfo, info.FullExpandFoldersInfo, info.CollapseFolderInfo, info.ExpandFolderInfo);
            // Copies info's images, texts and delegates into the explorer control's configuration;
            // ActiveGroupChangeAction is the only member built here.
            this.explorerControlInfo = new ExplorerControlInfo
            {
                FullCollapseFoldersInfo = this.info.FullCollapseFoldersInfo,
                FullExpandFoldersInfo = this.info.FullExpandFoldersInfo,
                CollapseFolderInfo = this.info.CollapseFolderInfo,
                ExpandFolderInfo = this.info.ExpandFolderInfo,
                DesktopNavigationImage = this.info.DesktopNavigationImage,
                DesktopRefreshImage = this.info.DesktopRefreshImage,
                WidgetsPageText = this.info.WidgetsPageText,
                FavoritesLayout = this.info.FavoritesLayout,
                ShowNotificationsActionInfo = this.info.ShowNotificationsActionInfo,
                ClosedNotificationViewId = this.info.ClosedNotificationViewId,
                ClosedNotificationTranslation = this.info.ClosedNotificationTranslation,
                BaseColor = this.info.BaseColor,
                ActiveGroupChangeAction = group =>
                {
                    // The selection handler is detached while the group is selected from code, so
                    // OnMainMenuControlItemSelected does not handle this selection. The finally
                    // block reattaches it even if SetMainMenuItem throws.
                    this.mainMenuControl.OnItemSelected -= this.OnMainMenuControlItemSelected;
                    try
                    {
                        this.SetMainMenuItem(group);
                    }
                    finally
                    {
                        this.mainMenuControl.OnItemSelected += this.OnMainMenuControlItemSelected;
                    }
                },
                GetActiveItemForShowFunc = this.info.GetActiveItemForShowFunc,
                GetViewForShowFunc = this.info.GetViewForShowFunc,
                GetNavigationItemActionsFunc = this.info.GetNavigationItemActionsFunc,
                SetFolderViewForShowAction = this.info.SetFolderViewForShowAction,
                SetFolderAction = this.info.SetFolderAction,
                GetNavigationItemFolderMenuItemsFunc = this.info.GetNavigationItemFolderMenuItemsFunc,
                GetDesktopGroupsFunc = this.info.GetDesktopGroupsFunc,
                LoadUserSettingsAction = this.info.LoadUserSettingsAction,
                SaveUserSettingsAction = this.info.SaveUserSettingsAction,
                InitNavigationItemsAction = this.info.InitNavigationItemsAction,
                  GetItemFoldersFunc = this.info.GetItemFoldersFunc,
                LoadNavigationWidthFunc = this.info.LoadNavigationWidthFunc,
                SaveNavigationWidthAction = this.info.SaveNavigationWidthAction,
                LoadFolderSplitterPositionFunc = this.info.LoadFolderSplitterPositionFunc,
                SaveFolderSplitterPositionAction = this.info.SaveFolderSplitterPositionAction,
                GetNotificationViewsFunc = this.info.GetNotificationViewsFunc,
                SaveNotificationCenterUserSettingsAction = this.info.SaveNotificationCenterUserSettingsAction,
                LoadNotificationCenterUserSettingsFunc = this.info.LoadNotificationCenterUserSettingsFunc,
                GetStatusItemsFunc = this.info.GetStatusItemsFunc,
                InitNotificationServiceAction = this.info.InitNotificationServiceAction,
                GetFavoriteItemOrderFunc = this.info.GetFavoriteItemOrderFunc,
                SaveFavoritesOrderAction = this.info.SaveFavoritesOrderAction,
                UpdateOverlayIconAction = this.info.OnUnreadNotificationsCountChanged,
                InitUnreadInboxEmailsCounter = this.info.InitUnreadInboxEmailsCounter
            };
            this.info.OnNavigationRefresh += this.OnNavigationRefresh;
            // The explorer control receives the same context, the configuration above, the
            // ribbon's item manager and the tile menu.
            this.explorerControl.Init(this.interactiveContext, this.explorerControlInfo, menuActionsMenuItemManager, this.mainMenuControl);

            // Unlike the other info events, alerts are passed to the explorer control directly
            // rather than through SafeInvoke.
            this.info.OnShowAlertView += i =>
            {
                this.explorerControl.ShowAlertView(i);
            };

            // Favorite additions and removals set the item's flag and refresh the favorites list;
            // see UpdateFavorites.
            this.info.OnAddedFavorites += i =>
            {
                this.SafeInvoke(c => this.UpdateFavorites(i, true));
            };
            this.info.OnRemovedFavorites += i =>
            {
                this.SafeInvoke(c => this.UpdateFavorites(i, false));
            };

            // Hooks the form and all its current descendants, so a click on any of them can hide
            // an open menu.
            this.InitControlForClick(this);
        }

        public void ShowView(long viewId)
        {
            this.explorerControl.ShowView(viewId);
        }

        private void OnControlAdded(object sender, ControlEventArgs e)
        {
            this.InitControlForClick(e.Control);
        }

        private void OnControlClick(object sender, EventArgs e)
        {
            // Clicks on controls implementing IPrimeContextMenuControl leave the menu open; clicks
            // on any other hooked control hide it.
            if (sender is IPrimeContextMenuControl)
            {
                return;
            }

            this.interactiveContext.HideMenu();
        }

        /// <summary>
        /// Unsubscribes before subscribing, so calling this again on a control that is already
        /// hooked, such as a re-added one, does not attach duplicate handlers. It recurses into
        /// current children; children added later are hooked through OnControlAdded.
        /// </summary>
        private void InitControlForClick(Control control)
        {
            control.ControlRemoved -= this.OnControlRemoved;
            control.ControlAdded -= this.OnControlAdded;
            control.Click -= this.OnControlClick;
            foreach (Control e in control.Controls)
            {
                this.InitControlForClick(e);
            }

            control.Click += this.OnControlClick;
            control.ControlAdded += this.OnControlAdded;
            control.ControlRemoved += this.OnControlRemoved;
        }

        private void OnControlRemoved(object sender, ControlEventArgs e)
        {
            // Only the removed control itself is unhooked and its descendants keep their handlers.
            // InitControlForClick removes those before subscribing again if the control is
            // re-added.
            e.Control.ControlRemoved -= this.OnControlRemoved;
            e.Control.ControlAdded -= this.OnControlAdded;
            e.Control.Click -= this.OnControlClick;
        }

        private void OnNavigationRefresh()
        {
            // Runs the refresh through SafeInvoke with an async lambda that awaits the interactive
            // context, the same pattern OnTitleChanged and OnIconChanged use.
            this.SafeInvoke(async c =>
            {
                await this.interactiveContext.ExecuteAsInteractiveAsync(async i =>
                {
                    await this.explorerControl.RefreshNavigationControl(i);
                });
            });
        }

        private void UpdateFavorites(NavigationItemInfo item, bool isFavorite)
        {
            // Sets the flag on the shared NavigationItemInfo first, so the refresh reads the new
            // value.
            item.IsFavorite = isFavorite;
            this.explorerControl.RefreshFavoriteItems();
        }

        /// <summary>
        /// Reads ExplorerSettings, so it must run after it is loaded; InitFormSettings calls it
        /// right after loading.
        /// </summary>
        private void ApplyExplorerFormSettings()
        {
            this.WindowState = this.ExplorerSettings.WindowState;
            this.Size = this.ExplorerSettings.WindowSize;

            // Restores the saved layout only while the expand/collapse button is not hidden;
            // ShowDesktop hides the button and forces Simplified.
            if (this.menuActionsControl.ShowExpandCollapseButton != DefaultBoolean.False)
            {
                this.menuActionsControl.CommandLayout = this.GetMenuActionsControlCommandLayout();
            }

            // Records layout changes only while the button is shown, so the Simplified layout
            // forced on the desktop is not saved. The value is persisted in OnFormClosing.
            this.menuActionsControl.CommandLayoutChanged += (s, e) =>
            {
                if (this.menuActionsControl.ShowExpandCollapseButton == DefaultBoolean.False)
                {
                    return;
                }

                this.ExplorerSettings.MenuActionsControlCommandLayoutName = e.CommandLayout.ToString();
            };
        }

        private void OnTitleChanged()
        {
            this.SafeInvoke(async c =>
            {
                await this.interactiveContext.ExecuteAsInteractiveAsync(async i =>
                {
                    await this.SetTitle(i);
                });
            });
        }

        private void OnIconChanged()
        {
            this.SafeInvoke(async c =>
            {
                await this.interactiveContext.ExecuteAsInteractiveAsync(async i =>
                {
                    await this.SetIcon(i);
                });
            });
        }

        private void OnOpacityChanged(bool isTransparent)
        {
            this.SafeInvoke(c =>
            {
                // For example, true gives Opacity 0.85 and false gives 1.
                this.Opacity = isTransparent ? Opacity85Percent : Opacity100Percent;
            });
        }

        private void OnDesktopNavButtonClick(object sender, NavElementEventArgs e)
        {
            // Clears the tile menu selection, then shows the desktop with the simplified ribbon.
            this.interactiveContext.ExecuteAsInteractive(i =>
            {
                this.SetMainMenuItem(null);
                this.ShowDesktop();
            });
        }

        protected override void OnKeyUp(KeyEventArgs e)
        {
            // The base handler runs first; the key-up is then forwarded only if the matching
            // key-down went to the explorer control.
            base.OnKeyUp(e);
            if (!this.isKeyPressed)
            {
                return;
            }

            this.isKeyPressed = false;
            this.explorerControl.DoKeyUp(e);
        }

        protected override async void OnKeyDown(KeyEventArgs e)
        {
            // Ctrl+F opens the tile menu's search and is passed neither to base nor to the
            // explorer control; every other key goes to both.
            if (e.Control && e.KeyCode == Keys.F)
            {
                await this.interactiveContext.ExecuteAsInteractiveAsync(async i =>
                {
                    await this.mainMenuControl.OpenSearchMenu(i);
                });
            }
            else
            {
                base.OnKeyDown(e);
                this.isKeyPressed = true;
                this.explorerControl.DoKeyDown(e);
            }
        }

        /// <summary>
        /// Order matters here. Settings must load before ApplyExplorerFormSettings reads them, and
        /// the main menu must be fetched before InitMainMenu and InitControls use it. The active
        /// item is selected only after the controls exist.
        /// </summary>
        private async void InitFormSettings()
        {
            this.ExplorerSettings = this.info.LoadExplorerSettingsFunc.Invoke();
            this.ApplyExplorerFormSettings();
            await this.interactiveContext.ExecuteAsInteractiveAsync(async i =>
            {
                await this.SetTitle(i);
                await this.SetIcon(i);
                try
                {                    
                    // On failure the flag is set and the exception is rethrown, which skips the
                    // rest of this callback.
                    this.mainMenu = await this.info.GetMainMenuFunc.Invoke(i);
                }
                catch
                {
                    this.hasMainMenuInitializationError = true;
                    throw;
                }

                this.InitMainMenu();
                await this.explorerControl.InitControls(mainMenu.Categories, mainMenu.GetNavigationGroupsFunc, mainMenu.GetActiveNavigationGroupFunc);

                // A null active item leaves no menu item selected and shows the desktop instead.
                MainMenuEntity active = await this.info.GetMainMenuItemFunc.Invoke(i);
                this.SetMainMenuItem(active);
                if (active == null)
                {
                    this.ShowDesktop();
                }

                await this.info.OnStartedFunc.Invoke(i);

            });

            this.explorerControl.ShowNotificationCenter();
            // Closing after a menu error is deferred to this point; OnFormClosing then returns
            // early because of the same flag.
            if (this.hasMainMenuInitializationError)
            {
                this.Close();
            }
        }

        private void ShowDesktop()
        {
            // The explorer control hands its page source to this callback, which refreshes the
            // ribbon. The ribbon is then set to the Simplified layout without an expand/collapse
            // button.
            this.explorerControl.ShowDesktop(p =>
            {
                this.menuActionsControl.RefreshActions(p);
            });

            this.menuActionsControl.ShowExpandCollapseButton = DefaultBoolean.False;
            this.menuActionsControl.CommandLayout = CommandLayout.Simplified;
        }

        /// <summary>
        /// Skips every check after a menu error or an Application.Exit call. Otherwise base
        /// handlers may cancel first, then CanCloseApplicationFunc decides, other top-level forms
        /// are closed one by one, and settings are saved.
        /// </summary>
        protected override void OnFormClosing(FormClosingEventArgs e)
        {
            if (this.hasMainMenuInitializationError)
            {
                return;
            }

            if (e.CloseReason == CloseReason.ApplicationExitCall)
            {
                return;
            }

            base.OnFormClosing(e);
            if (e.Cancel)
            {
                return;
            }

            // Counts only visible, undisposed top-level forms that have no owner or parent,
            // leaving out this form and tooltip windows.
            List<Form> openedOtherForms = System.Windows.Forms.Application.OpenForms?.Cast<Form>()
                .Where(i => i != this && i.Owner == null && i.Parent == null && i.Visible && !i.IsDisposed && !i.Disposing &&
                            !(i is TooltipForm)).ToList();

            this.interactiveContext.ExecuteAsInteractive(i =>
            {
                try
                {
                    // CanCloseApplicationFunc receives the number of other open forms, for example
                    // 2, and Cancel is set to the negation of its answer.
                    e.Cancel = !this.info.CanCloseApplicationFunc.Invoke(i, openedOtherForms.Count);
                }
                catch (SessionException)
                {
                    e.Cancel = false;
                }
                catch
                {
                    e.Cancel = true;
                    throw;
                }
            });

            if (e.Cancel)
            {
                return;
            }

            bool isClosed = false;
            // Form.Close raises FormClosed synchronously when the close goes ahead, so isClosed
            // shows whether each form closed. The first form that stays open ends the loop and
            // cancels this close; forms closed before it stay closed.
            FormClosedEventHandler formClosedHandler = (x, y) => isClosed = true;
            foreach (Form openedForm in openedOtherForms)
            {
                isClosed = false;
                openedForm.FormClosed += formClosedHandler;
                try
                {
                    openedForm.Close();
                    e.Cancel = !isClosed;
                }
                finally
                {
                    openedForm.FormClosed -= formClosedHandler;
                }

                if (e.Cancel)
                {
                    break;
                }
            }

            if (e.Cancel)
            {
                return;
            }

            this.interactiveContext.ExecuteAsInteractive(i =>
            {
                if (this.ExplorerSettings != null)
                {
                    // A minimized state is never saved, and the size is saved only in the Normal
                    // state, so a maximized window keeps its last normal size.
                    if (this.WindowState != FormWindowState.Minimized)
                    {
                        this.ExplorerSettings.WindowState = this.WindowState;
                    }

                    if (this.WindowState == FormWindowState.Normal)
                    {
                        this.ExplorerSettings.WindowSize = this.Size;
                    }

                    this.info.SaveExplorerSettingsAction.Invoke(this.ExplorerSettings);
                }

                this.explorerControl.SaveUserSettings();
                // ViewClosingFunc's result sets the final Cancel after the settings are already
                // saved; the user settings cache is flushed in either case.
                e.Cancel = this.info.ViewClosingFunc.Invoke(i);
                ContainerFactory.GetItem<IUserSettingsCacheManager>().Flush();
            });
        }

        private async Task SetTitle(IInteractive interactive)
        {
            // Used at startup and whenever info raises OnTitleChanged.
            string text = await this.info.GetTitleFunc.Invoke(interactive);
            this.Text = text;
        }

        private async Task SetIcon(IInteractive interactive)
        {
            // Updates both the window icon and the taskbar overlay. The overlay is set between
            // BeginUpdate and EndUpdate on the TaskbarAssistant assigned to this form in Init.
            Icon icon = await this.info.GetIconFunc.Invoke(interactive);
            this.Icon = icon;

            TaskbarAssistant taskBarService = TaskbarAssistant.Default;
            Image overlayIcon = await this.info.GetOverlayIconFunc.Invoke(interactive);
            taskBarService.BeginUpdate();
            taskBarService.OverlayIcon = overlayIcon;
            taskBarService.EndUpdate();
        }

        private void InitMainMenu()
        {
            // Requires mainMenu to be loaded. It fills the tile menu and only then subscribes to
            // item selection and action clicks.
            this.SafeInvoke(c =>
            {
                this.mainMenuControl.SetMenu(this.mainMenu.Categories, this.mainMenu.Actions);
                this.mainTileNavButton.Caption = this.mainMenu.Text;
                this.mainTileNavButton.ImageOptions.Image = this.mainMenu.Image;
                this.mainMenuControl.OnItemSelected += this.OnMainMenuControlItemSelected;
                this.mainMenuControl.OnActionClick += this.OnMainMenuControlActionClick;
            });
        }

        private async void OnMainMenuControlActionClick(MainMenuActionItemInfo item)
        {
            await this.interactiveContext.ExecuteAsInteractiveAsync(async i =>
            {
                await item.Action.Invoke(i);
            });
        }

        private async void OnMainMenuControlItemSelected(MainMenuEntity e)
        {
            // A user's selection shows that item's navigation groups, restores the saved ribbon
            // layout and re-enables the expand/collapse button that ShowDesktop hides.
            await this.explorerControl.ShowNavigationGroups(e);
            this.menuActionsControl.CommandLayout = this.GetMenuActionsControlCommandLayout();
            this.menuActionsControl.ShowExpandCollapseButton = DefaultBoolean.Default;
        }

        private void SetMainMenuItem(MainMenuEntity mainMenuEntity)
        {
            this.SafeInvoke(c =>
            {
                this.mainMenuControl.SelectItem(mainMenuEntity);
            });
        }

        private CommandLayout GetMenuActionsControlCommandLayout()
        {
            // Falls back to Classic when settings are missing, the saved name is empty or the name
            // does not parse. For example, "Simplified" parses to CommandLayout.Simplified.
            if (this.ExplorerSettings?.MenuActionsControlCommandLayoutName.IsEmpty() ?? true)
            {
                return CommandLayout.Classic;
            }

            if (!Enum.TryParse(this.ExplorerSettings.MenuActionsControlCommandLayoutName, out CommandLayout commandLayout))
            {
                return CommandLayout.Classic;
            }

            return commandLayout;
        }

        public async Task ReloadView()
        {
            await this.explorerControl.ReloadView();
        }

        protected override FormPainter CreateFormBorderPainter()
        {
            // Uses the painter from the container's IExplorerSkin when it supplies one, otherwise
            // the default XtraForm border painter.
            FormPainter formPainter = this.ExplorerSkin.GetFormPainter(this, this.LookAndFeel);
            if (formPainter != null)
            {
                return formPainter;
            }

            return base.CreateFormBorderPainter();
        }

        #region InitializeComponent
        private IContainer components = null;
        private MainMenuControl mainMenuControl;
        private NavButton mainTileNavButton;
        private Nortavex.Controls.MenuActions.MenuActionsControl menuActionsControl;
        private NavButton desktopNavButton;
        private DevExpress.XtraBars.BarAndDockingController barAndDockingController;
        private ExplorerControl explorerControl;

        protected override void Dispose(bool disposing)
        {
            // Disposes the designer container, which owns barAndDockingController; base disposes
            // the child controls in the form's control collection.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Builds the tile menu, ribbon and explorer control. The explorer control is added first,
        /// so with fill docking it takes the space left below the 40-pixel menu and the ribbon.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.mainMenuControl = new MainMenuControl();
            this.desktopNavButton = new NavButton();
            this.mainTileNavButton = new NavButton();
            this.menuActionsControl = new Nortavex.Controls.MenuActions.MenuActionsControl();            
            this.barAndDockingController = new DevExpress.XtraBars.BarAndDockingController(this.components);
            this.explorerControl = new Nortavex.Controls.Explorer.ExplorerControl();
            ((System.ComponentModel.ISupportInitialize)(this.mainMenuControl)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.menuActionsControl)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.barAndDockingController)).BeginInit();
            this.SuspendLayout();
            // mainMenuControl
            this.mainMenuControl.Buttons.Add(this.desktopNavButton);
            this.mainMenuControl.Buttons.Add(this.mainTileNavButton);
            this.mainMenuControl.DefaultCategory.Name = "tileNavCategory";
            this.mainMenuControl.DefaultCategory.Tile.DropDownOptions.BeakColor = System.Drawing.Color.Empty;
            this.mainMenuControl.Dock = System.Windows.Forms.DockStyle.Top;
            this.mainMenuControl.Location = new System.Drawing.Point(0, 0);
            this.mainMenuControl.LookAndFeel.SkinName = "Office 2013";
            this.mainMenuControl.LookAndFeel.UseDefaultLookAndFeel = false;
            this.mainMenuControl.MainButtonBehavior = TileNavPaneMainButtonBehavior.SelectFirstItem;
            this.mainMenuControl.Name = "mainMenuControl";
            this.mainMenuControl.Size = new System.Drawing.Size(866, 40);
            this.mainMenuControl.TabIndex = 1;
            // desktopNavButton
            this.desktopNavButton.Alignment = DevExpress.XtraBars.Navigation.NavButtonAlignment.Left;
            this.desktopNavButton.AppearanceHovered.BackColor = System.Drawing.Color.LightGray;
            this.desktopNavButton.AppearanceHovered.Options.UseBackColor = true;
            this.desktopNavButton.Caption = null;
            this.desktopNavButton.Name = "navButtonHome";
            // mainTileNavButton
            this.mainTileNavButton.Caption = "Nortavex Prime";
            this.mainTileNavButton.IsMain = true;
            this.mainTileNavButton.Name = "mainTileNavButton";
            // menuActionsControl
            this.menuActionsControl.AllowMinimizeRibbon = false;
            this.menuActionsControl.Controller = this.barAndDockingController;
            this.menuActionsControl.ExpandCollapseItem.Id = 0;
            this.menuActionsControl.Items.AddRange(new DevExpress.XtraBars.BarItem[] {
            this.menuActionsControl.ExpandCollapseItem,
            this.menuActionsControl.SearchEditItem});
            this.menuActionsControl.Location = new System.Drawing.Point(0, 40);
            this.menuActionsControl.MaxItemId = 1;
            this.menuActionsControl.Name = "menuActionsControl";
            this.menuActionsControl.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonControlStyle.Office2010;
            this.menuActionsControl.ShowApplicationButton = DevExpress.Utils.DefaultBoolean.False;
            this.menuActionsControl.Size = new System.Drawing.Size(866, 22);
            this.menuActionsControl.ToolbarLocation = DevExpress.XtraBars.Ribbon.RibbonQuickAccessToolbarLocation.Hidden;
            // barAndDockingController
            this.barAndDockingController.LookAndFeel.SkinName = "Office 2013";
            this.barAndDockingController.LookAndFeel.UseDefaultLookAndFeel = false;
            this.barAndDockingController.PropertiesBar.AllowLinkLighting = false;
            // explorerControl
            this.explorerControl.Dock = System.Windows.Forms.DockStyle.Fill;
            this.explorerControl.Location = new System.Drawing.Point(0, 62);
            this.explorerControl.LookAndFeel.SkinName = "Office 2013";
            this.explorerControl.LookAndFeel.UseDefaultLookAndFeel = false;
            this.explorerControl.Name = "explorerControl";
            this.explorerControl.Size = new System.Drawing.Size(866, 488);
            this.explorerControl.TabIndex = 4;
            // ExplorerForm
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(866, 550);
            this.Controls.Add(this.explorerControl);
            this.Controls.Add(this.menuActionsControl);
            this.Controls.Add(this.mainMenuControl);
            this.LookAndFeel.UseDefaultLookAndFeel = false;
            this.Name = "ExplorerForm";
            this.Text = "ExplorerForm";
            ((System.ComponentModel.ISupportInitialize)(this.mainMenuControl)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.menuActionsControl)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.barAndDockingController)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion
    }
}
