/*
 * Hosts a left-docked navigation panel with a bar of groups and items, an optional folder tree and
 * a favorites list, and shows the selected item's view in the host area to its right. Init must
 * run first, because every other member uses the context, info and menu manager it stores.
 * SetNavigationGroups rebuilds the bar. A link click or a group change asks the info callbacks for
 * a view, and the private ShowItem swaps the active view, updates menus and loads folders. The
 * fields activeNavigationItem, activeNavigationItemView and isFolderNavigationItem are shared by
 * these paths, and splitter position and panel width are saved and restored through info
 * callbacks.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Forms;
using DevExpress.Utils;
using DevExpress.Utils.Drawing;
using DevExpress.XtraBars;
using DevExpress.XtraBars.Docking;
using DevExpress.XtraEditors;
using DevExpress.XtraLayout;
using DevExpress.XtraLayout.Utils;
using DevExpress.XtraNavBar;
using DevExpress.XtraNavBar.ViewInfo;
using DevExpress.XtraTreeList;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.BW2Control;
using Nortavex.Controls.MenuActions.MenuItem;
using Nortavex.ObjectModel;
using Nortavex.Utils;

namespace Nortavex.Controls.Explorer {
	internal partial class NavigationControl : XtraUserControl {

		/// <summary>
		/// These constants feed the default folder-splitter position in
		/// RestorePositionSplitterItemFolders: 140 for up to 3 links, plus 25 per link above 3, up
		/// to 315 at 10 links, and 315 for more than 10.
		/// </summary>
		private const int MinShownNavigationItemCount = 3;
		private const int MaxShownNavigationItemCount = 10;
		private const int MinShownNavigationItemPosition = 140;
		private const int MaxShownNavigationItemPosition = 315;
		private const int ShownNavigationItemHeight = 25;
		/// <summary>
		/// Width given to the dock panel when no saved width is returned.
		/// </summary>
		private const int DefaultNavigationWidth = 330;

		/// <summary>
		/// Height of one favorites row; SetFavoritesControlHeigth adds one extra row for the group
		/// header.
		/// </summary>
		private const int NavigationButtonHeigth = 28;
		
		private MenuItemManager menuItemManager;
		private IInteractiveContext interactiveContext;
		private NavigationControlInfo info;
		/// <summary>
		/// The item whose view is shown, compared by the click handlers and by custom link drawing.
		/// </summary>
		private NavigationItemInfo activeNavigationItem;
		private INavigationItemView activeNavigationItemView;
		/// <summary>
		/// Makes the saved panel width get applied only once per instance.
		/// </summary>
		private bool isRestoredNavigationWidth;
		/// <summary>
		/// Set by the favorites NavDragDrop event so the next Remove in the links collection is
		/// treated as a reorder.
		/// </summary>
		private bool isFavoriteItemDragDrop;
		/// <summary>
		/// Set after a folder is selected, so that clicking or showing the already-active item
		/// shows it again instead of being ignored.
		/// </summary>
		private bool isFolderNavigationItem;

		internal NavBarControl NavBarControl {
			get { return this.navBarControl; }
		}
		
		/// <summary>
		/// Raised with favorite item ids in their current link order after a drag within favorites.
		/// </summary>
		internal event Action<ICollection<long>> OnFavoriteOrderChanged;

		/// <summary>
		/// Maps bar groups built by SetNavigationGroups back to their info; cleared and refilled on
		/// each rebuild.
		/// </summary>
		private readonly IDictionary<NavBarGroup, NavigationGroupInfo> navigationGroups = new Dictionary<NavBarGroup, NavigationGroupInfo>();
		
		public NavigationControl() {
			this.InitializeComponent();
			MinimumSize = this.GetNavigationControlMinimumSize();
		}
		
		/// <summary>
		/// Starts at 720 and lowers it to the screen working height minus 300, with a floor of 450.
		/// A 900-pixel area gives 600, and a 700-pixel area gives 400, raised to 450. If the screen
		/// query throws, 450 is used, and the width is always 500.
		/// </summary>
		private Size GetNavigationControlMinimumSize() {
            int minimumHeight = 720;
            try {
				int availableHeight = Screen.FromControl(this).WorkingArea.Height;
				if (minimumHeight > availableHeight - 300) {
					minimumHeight = availableHeight - 300;
					if (minimumHeight < 450)
						minimumHeight = 450;
				}
			} catch {
				minimumHeight = 450;
			}
			return new Size(500, minimumHeight);
		}
		
		/// <summary>
		/// Keys are forwarded to the active view; nothing happens when no view is shown.
		/// </summary>
		public void DoKeyUp(KeyEventArgs args) {
			activeNavigationItemView?.DoKeyUp(args);
		}

		public void DoKeyDown(KeyEventArgs args) {
			activeNavigationItemView?.DoKeyDown(args);
		}

		public void Init(IInteractiveContext interactiveContext, NavigationControlInfo info, MenuItemManager menuItemManager) {
			this.interactiveContext = interactiveContext;
			this.info = info;
			this.menuItemManager = menuItemManager;
			this.navBarControl.ActiveGroupChanged += this.OnNavBarControlActiveGroupChanged;
			this.navBarControl.CustomDrawLink += this.OnNavBarControlCustomDrawLink;
			// This caption handler is never detached, so the panel caption follows the active
			// group even while SetNavigationGroups has the main handler removed.
			this.navBarControl.ActiveGroupChanged += (s, e) => 
				this.navigationDockPanel.Text = e.Group?.Caption;
			this.navBarControl.DragDropFlags = NavBarDragDrop.None;
			this.navigationItemPopupMenu.BeforePopup += this.OnNavigationItemPopupMenuBeforePopup;
			// Menu items are created anew in BeforePopup each time, so they are cleared on close
			// to keep them from piling up.
			this.navigationItemPopupMenu.CloseUp += (s, e) => this.navigationItemBarManager.Items.Clear();
			this.itemFoldersControl.Init(this.interactiveContext, this.info.FullCollapseFoldersInfo, this.info.FullExpandFoldersInfo, this.info.CollapseFolderInfo, this.info.ExpandFolderInfo);
			this.itemFoldersControl.OnFolderSelected += this.OnItemFoldersControlFolderSelected;
			this.itemFoldersControl.OnFoldersDragOver += this.OnItemFoldersControlFoldersDragOver;
			this.itemFoldersControl.OnFoldersDragDrop += this.OnItemFoldersControlFoldersDragDrop;
			this.itemFoldersControl.OnPopupMenuShowing += this.OnItemFoldersControlPopupMenuShowing;
			// The folder area stays hidden until SetItemFolders finds folders for the active item.
			this.splitterItemFoldres.Visibility = LayoutVisibility.Never;
			this.lciItemFolders.Visibility = LayoutVisibility.Never;
			// Every docking attempt is cancelled, so the panel stays docked on the left.
			this.dockManager.StartDocking += (s, e) => e.Cancel = true;
			this.favoritesNavBarControl.NavDragDrop += (s, e) => this.isFavoriteItemDragDrop = true;
			this.navigationDockPanel.Appearance.BorderColor = this.info.BaseColor;
			this.layoutControl.AllowCustomization = false;
			// Splitter items get the base color filled under their default drawing.
			this.layoutControl.CustomDraw += (s, e) => {
				if (e.Item is SplitterItem) {
					e.Cache.FillRectangle(this.info.BaseColor, e.Bounds);
					e.DefaultDraw();
					e.Handled = true;
				}
			};
			this.info.Init(this.itemFoldersControl);
		}

		/// <summary>
		/// The body runs through SafeInvoke. Old items are cleared and handed, with the new ones,
		/// to InitNavigationItemsAction.
		/// </summary>
		public void SetNavigationGroups(IEnumerable<NavigationGroupInfo> navigationGroups, NavigationGroupInfo activeNavigationGroup) {
			this.SafeInvoke(c => {
				this.navBarControl.BeginUpdate();
				try {
					NavBarGroup navigationGroup = null;
					// Detached while groups are cleared, added and made active, so the rebuild
					// itself triggers no view loading; it is reattached in the finally block after
					// ActiveGroup is set.
					this.navBarControl.ActiveGroupChanged -= this.OnNavBarControlActiveGroupChanged;
					try {
						var clearingNavigationItems = new List<NavigationItemInfo>();
						foreach (NavBarItem navBarItem in this.navBarControl.Items) {
							if (navBarItem is CustomNavBarItem item && item.NavigationItem != null) {
								clearingNavigationItems.Add(item.NavigationItem);
								item.Clear();
							}
						}
						this.navBarControl.Items.Clear();
						this.navBarControl.Groups.Clear();
						this.navigationGroups.Clear();
						var shownNavigationItems = new List<NavigationItemInfo>();
						foreach (NavigationGroupInfo info in navigationGroups) {
							NavBarGroup group = this.navBarControl.Groups.Add();
							group.Caption = info.Text;
							group.ImageOptions.LargeImage = info.Image;
							if (info == activeNavigationGroup)
								navigationGroup = group;
							foreach (NavigationItemInfo itemInfo in info.Items) {
								NavBarItemLink link = group.ItemLinks.Add(new CustomNavBarItem(itemInfo));
								shownNavigationItems.Add(itemInfo);
								// A click on the already-active item is ignored unless a folder
								// was selected. In that case isForceChange is false, so the view
								// is shown again without reloading folders, and the folder
								// selection is cleared instead.
								link.Item.LinkClicked += async (s, e) => {
									bool isForceChange = itemInfo != this.activeNavigationItem;
									if (!isForceChange && !this.isFolderNavigationItem)
										return;
									await this.interactiveContext.ExecuteAsInteractiveAsync(async i => {
										this.SavePositionSplitterItemFolders();
										INavigationItemView view = await this.info.GetViewForShowFunc(i, itemInfo, this.info);
										await this.ShowItem(i, itemInfo, view, isForceChange);
									});
									this.isFolderNavigationItem = false;
								};
							}
							this.navigationGroups.Add(group, info);
						}
						this.interactiveContext.ExecuteAsInteractive(i => {
							this.info.InitNavigationItemsAction(i, clearingNavigationItems, shownNavigationItems);
						});
					} finally {
						// Stays null when activeNavigationGroup is not among the given groups.
						this.navBarControl.ActiveGroup = navigationGroup;
						this.navBarControl.ActiveGroupChanged += this.OnNavBarControlActiveGroupChanged;
					}
				} finally {
					this.navBarControl.EndUpdate();
					this.isFolderNavigationItem = false;
				}
			}, true);
		}

		/// <summary>
		/// Clears and hides the favorites, and leaves them hidden when items is empty. Otherwise it
		/// builds one group ordered by Order, attaching the reorder handler only after links are
		/// added so the filling does not fire it.
		/// </summary>
		public void SetFavorites(CaptionInfo favoritesLayout, IEnumerable<FavoriteItemInfo> items) {
			this.favoritesNavBarControl.BeginUpdate();
			this.layoutControl.BeginUpdate();
			try {
				foreach (NavBarGroup group in this.favoritesNavBarControl.Groups) {
					group.ItemLinks.CollectionChanged -= this.OnFavoritesGroupItemLinksCollectionChanged;
				}
				foreach (NavBarItem navBarItem in this.favoritesNavBarControl.Items) {
					if (navBarItem is CustomNavBarItem item) {
						item.Clear();
					}
				}
				this.favoritesNavBarControl.Items.Clear();
				this.favoritesNavBarControl.Groups.Clear();
				this.favoritesLayoutControlItem.Visibility = LayoutVisibility.Never;
				if (items.IsEmpty())
					return;
				NavBarGroup group2 = this.favoritesNavBarControl.Groups.Add();
				group2.Caption = favoritesLayout.Text;
				group2.ImageOptions.SmallImage = favoritesLayout.Image;
				foreach (FavoriteItemInfo itemInfo in items.OrderBy(i => i.Order)) {
					NavBarItemLink link = group2.ItemLinks.Add(new CustomNavBarItem(itemInfo.NavigationItem));
					// Favorite clicks run the item's own OpenAction, not ShowItem.
					link.Item.LinkClicked += async (s, e) => 
						await this.interactiveContext.ExecuteAsInteractiveAsync(async i => await itemInfo.OpenAction());
				}
				this.favoritesNavBarControl.ActiveGroup = group2;
				group2.ItemLinks.CollectionChanged += this.OnFavoritesGroupItemLinksCollectionChanged;
				this.SetFavoritesControlHeigth();
			} finally {
				this.favoritesNavBarControl.EndUpdate();
				this.layoutControl.EndUpdate();
			}
		}
		
		/// <summary>
		/// Height is (favorite count + 1) × 28, capped at a third of this control's height. Four
		/// favorites give 140, and in a control 300 high the cap is 100. Min and max are set equal
		/// so the layout item keeps exactly that height.
		/// </summary>
		public void SetFavoritesControlHeigth() {
			int heigth = ((this.favoritesNavBarControl.Items?.Count ?? 0) + 1) * NavigationButtonHeigth;
			int defsizes = this.Height / 3;
			if (heigth > defsizes) {
				heigth = defsizes;
			}
			this.favoritesLayoutControlItem.MinSize = new Size(this.favoritesLayoutControlItem.MinSize.Width, heigth);
			this.favoritesLayoutControlItem.MaxSize = new Size(this.favoritesLayoutControlItem.MaxSize.Width, heigth);
			this.favoritesLayoutControlItem.Visibility = LayoutVisibility.Always;
		}

		/// <summary>
		/// Reacts only to a Remove that follows a favorites drag-drop; the flag is reset so later
		/// removals are ignored. Ids are read from the group's links as they stand at that
		/// notification.
		/// </summary>
		private void OnFavoritesGroupItemLinksCollectionChanged(object sender, CollectionChangeEventArgs e) {
			if (!this.isFavoriteItemDragDrop || e.Action != CollectionChangeAction.Remove)
				return;
			this.isFavoriteItemDragDrop = false;
			ICollection<long> itemIds = (sender as NavLinkCollection).Group.ItemLinks.Select(i => i.Item).Cast<CustomNavBarItem>().Select(i => i.NavigationItem.Id).ToList();
			this.OnFavoriteOrderChanged?.Invoke(itemIds);
		}
		
		/// <summary>
		/// Does nothing if the item is already shown and no folder was selected; otherwise it
		/// rebuilds the groups before showing.
		/// </summary>
		public async Task ShowItem(IEnumerable<NavigationGroupInfo> navigationGroups, NavigationGroupInfo activeNavigationGroup, NavigationItemInfo item) {
			if (item == this.activeNavigationItem && !this.isFolderNavigationItem)
				return;
			this.SetNavigationGroups(navigationGroups, activeNavigationGroup);
			await this.ShowItem(activeNavigationGroup, item);
		}

		/// <summary>
		/// Order matters: SavePositionSplitterItemFolders must run while activeNavigationItem is
		/// still the outgoing item, before ShowItem replaces it. The width restore runs last.
		/// </summary>
		public async Task ShowItem(NavigationGroupInfo group, NavigationItemInfo item) {
			await this.interactiveContext.ExecuteAsInteractiveAsync(async i => {
				this.info.ActiveGroupChangeAction(group);
				this.SavePositionSplitterItemFolders();
				INavigationItemView view = await this.info.GetViewForShowFunc(i, item, this.info);
				await this.ShowItem(i, item, view, true);
				this.RestoreNavigationSplitterLocation();
			});
		}
		
		/// <summary>
		/// Saves null when the folder splitter is hidden, and saves nothing when no item is active.
		/// </summary>
		public void SavePositionSplitterItemFolders() {
			if (activeNavigationItem == null)
				return;
			int? position = null;
			if (this.splitterItemFoldres.Visibility == LayoutVisibility.Always)
				position = this.splitterItemFoldres.Position;
			this.interactiveContext.ExecuteAsInteractive(i => this.info.SaveFolderSplitterPositionAction(i, activeNavigationItem, position));
		}
		
		/// <summary>
		/// Saves null when the dock panel is not visible.
		/// </summary>
		public void SaveNavigationWidth() {
			int? position = null;
			if (this.navigationDockPanel.Visibility == DockVisibility.Visible)
				position = navigationDockPanel.Width;
			this.interactiveContext.ExecuteAsInteractive(i => this.info.SaveNavigationWidthAction(i, position));
		}

		protected override void OnLoad(EventArgs e) {
			base.OnLoad(e);
			this.navBarControl.View = new CustomNavPaneViewInfoRegistrator();
		}

		/// <summary>
		/// Clears the folder tree, then looks up the group's info, which stays null for a null or
		/// unknown group. It asks the info for the item to show and shows it with folders loaded.
		/// </summary>
		private async void OnNavBarControlActiveGroupChanged(object sender, NavBarGroupEventArgs e) {
			await this.interactiveContext.ExecuteAsInteractiveAsync(async i => {
				this.itemFoldersControl.GetFoldersControl().Nodes.Clear();
				NavigationGroupInfo navigationGroup = null;
				if (e.Group != null)
					this.navigationGroups.TryGetValue(e.Group, out navigationGroup);
				NavigationItemInfo info = await this.info.GetActiveItemForShowFunc(i, navigationGroup);
				await this.ShowItem(navigationGroup, info);
			});
		}
		
		/// <summary>
		/// Closes the previous view before showing the new one in the host. The view may be null,
		/// in which case menus are set with nulls. The bar refresh lets CustomDrawLink move the
		/// highlight to the new item.
		/// </summary>
		private async Task ShowItem(IInteractive interactive, NavigationItemInfo item, INavigationItemView view, bool isLoadFolders) {
			this.activeNavigationItem = item;
			if (this.activeNavigationItemView != null)
				this.activeNavigationItemView.Close();
			this.activeNavigationItemView = view;
			this.activeNavigationItemView?.Show(this.formHostControl);
			this.navBarControl.Refresh();
			this.menuItemManager.SetMenuActions(view?.GetMenuActionsController(), view?.GetMenuProvider());
			if (isLoadFolders)
				await this.SetItemFolders(interactive);
			else
				this.itemFoldersControl.ClearSelection();
		}
		
		/// <summary>
		/// Fetches a fresh view for the active item and shows it with folders reloaded; it is a
		/// no-op when no item is active.
		/// </summary>
		public async Task ReloadItem() {
			await this.interactiveContext.ExecuteAsInteractiveAsync(async i => {
				if (this.activeNavigationItem == null)
					return;
				INavigationItemView viewForShow = await this.info.GetViewForShowFunc(i, this.activeNavigationItem, this.info);
				await this.ShowItem(i, this.activeNavigationItem, viewForShow, true);
			});
		}

		/// <summary>
		/// The folder area is hidden first and revealed only when folders exist. The early returns
		/// skip the splitter restore, but the outer finally still refreshes the folder control with
		/// the list, which may be null, and re-enables it. The restore runs after EndUpdate so it
		/// sees the updated layout.
		/// </summary>
		public async Task SetItemFolders(IInteractive interactive) {
			this.itemFoldersControl.Enabled = false;
			NavigationItemFolderList itemFolders = null;
			try {
				this.layoutControl.BeginUpdate();
				try {
					this.lciItemFolders.Visibility = LayoutVisibility.Never;
					this.splitterItemFoldres.Visibility = LayoutVisibility.Never;
					if (this.activeNavigationItem == null)
						return;
					itemFolders = await this.info.GetItemFoldersFunc(interactive, this.activeNavigationItem);
					if (itemFolders.IsEmpty())
						return;
					this.lciItemFolders.Visibility = LayoutVisibility.Always;
					this.splitterItemFoldres.Visibility = LayoutVisibility.Always;
				} finally {
					this.layoutControl.EndUpdate();
				}
				this.RestorePositionSplitterItemFolders();
			} finally {
				this.itemFoldersControl.RefreshItems(itemFolders);
				this.info.FoldersDataChanged();
				this.itemFoldersControl.Enabled = true;
			}
		}
		

		/// <summary>
		/// Draws the active item's link as Selected only when it would otherwise draw Normal,
		/// leaving hover and pressed states unchanged.
		/// </summary>
		private void OnNavBarControlCustomDrawLink(object sender, CustomDrawNavBarElementEventArgs e) {
			this.interactiveContext.ExecuteAsInteractive(i => {
				if (!(e.ObjectInfo is NavLinkInfoArgs args))
					return;
				if (args.State != ObjectState.Normal)
					return;
				if (!(args.Link?.Item is CustomNavBarItem item))
					return;
				if (item.NavigationItem != this.activeNavigationItem)
					return;
				args.State = ObjectState.Selected;
			});
		}

		/// <summary>
		/// The link is found by hit-testing the mouse position on whichever bar opened the menu.
		/// The popup is cancelled when the mouse is off a link, when the link has no navigation
		/// item, or when there are no actions. Otherwise one button per action is added, starting a
		/// group where HasSeparator is set.
		/// </summary>
		private void OnNavigationItemPopupMenuBeforePopup(object sender, CancelEventArgs e) {
			var itemsPopupMenu = (sender as PopupMenu).Activator as NavBarControl;
			NavBarHitInfo hintInfo = itemsPopupMenu.CalcHitInfo(itemsPopupMenu.PointToClient(System.Windows.Forms.Control.MousePosition));
			if (!hintInfo.InLink) {
				e.Cancel = true;
				return;
			}
			CustomNavBarItem item = hintInfo.Link.Item as CustomNavBarItem;
			if (item == null || item.NavigationItem == null) {
				e.Cancel = true;
				return;
			}
			ICollection<NavigationItemActionInfo> actions = null;
			this.interactiveContext.ExecuteAsInteractive(i => actions = this.info.GetNavigationItemActionsFunc(i, item.NavigationItem));
			if (actions.IsEmpty()) {
				e.Cancel = true;
				return;
			}
			foreach (NavigationItemActionInfo action in actions) {
				var menuItem = new BarButtonItem(this.navigationItemBarManager,action.Text);
				menuItem.ImageOptions.Image = action.Image;
				menuItem.ItemClick += async (x, y) => await this.interactiveContext.ExecuteAsInteractiveAsync(async i => await action.Action(i));
				this.navigationItemPopupMenu.AddItem(menuItem).BeginGroup = action.HasSeparator;
			}
		}

		/// <summary>
		/// Setting the flag lets the next click on the active item show it again after the folder
		/// view was applied.
		/// </summary>
		private async void OnItemFoldersControlFolderSelected(NavigationItemFolderInfo folder) {
			await this.interactiveContext.ExecuteAsInteractiveAsync(async i => {
				this.isFolderNavigationItem = true;
				await this.info.SetFolderViewForShowAction(i, folder);
				this.activeNavigationItemView.ItemRefresh();
			});
		}

		/// <summary>
		/// Drops outside a folder, or with data GetDragDropData cannot read, are ignored; otherwise
		/// the selection ids are assigned to the folder.
		/// </summary>
		private async void OnItemFoldersControlFoldersDragDrop(NavigationItemFolderInfo folder, IDataObject data) {
			if (folder == null)
				return;
			DragDropData dragData = GetDragDropData(data);
			if (dragData == null)
				return;
			ItemUniqueId[] ids = dragData.SelectionUniqueIds;
			await this.interactiveContext.ExecuteAsInteractiveAsync(async i => {
				await this.info.SetFolderAction(i, folder.Id, ids);
			});
		}

		/// <summary>
		/// Allows Copy only over a folder with readable drag data.
		/// </summary>
		private DragDropEffects OnItemFoldersControlFoldersDragOver(NavigationItemFolderInfo folder, IDataObject data) {
			if (folder == null)
				return DragDropEffects.None;
			if (GetDragDropData(data) == null)
				return DragDropEffects.None;
			return DragDropEffects.Copy;
		}

		/// <summary>
		/// Accepts two forms. A format name ending in PortalDocumentDataObject makes the object
		/// itself supply file id and boid pairs. A format ending in GridSelection yields its
		/// payload as DragDropData. Anything else gives null.
		/// </summary>
		private DragDropData GetDragDropData(IDataObject data) {
			if (data == null)
				return null;
			string[] formatsOfData = data.GetFormats();
			if (formatsOfData.FirstOrDefault(i => i.EndsWith("PortalDocumentDataObject")) != null) {
				var paramData = data as PortalDocumentDataObject;
				var portalFileIds = new List<long>();
				var portalFileBoids = new List<long>();
				foreach (PortalDocumentDataObject.SelectedItem item in paramData.SelectedItems) {
					portalFileIds.Add(item.PortalFileId);
					portalFileBoids.Add(item.PortalFileBoid);
				}
				return new DragDropData(portalFileIds.ToArray(), portalFileBoids.ToArray());
			}
			string dataItem = formatsOfData.FirstOrDefault(i => i.EndsWith("GridSelection"));
			if (StringExtensions.IsEmpty(dataItem))
				return null;
			return data.GetData(dataItem) as DragDropData;
		}

		/// <summary>
		/// The menu items are materialized into a list inside the interactive call and returned
		/// after it.
		/// </summary>
		private IEnumerable<INavigationItemFolderMenuItem> OnItemFoldersControlPopupMenuShowing(NavigationItemFolderInfo folder) {
			IEnumerable<INavigationItemFolderMenuItem> result = null;
			this.interactiveContext.ExecuteAsInteractive(i => result = this.info.GetNavigationItemFolderMenuItemsFunc(i, folder).ToList());
			return result;
		}

		/// <summary>
		/// Uses the saved position when one exists, otherwise one from the active group's link
		/// count. With 6 links that gives 140 + (6 − 3) × 25 = 215, with 2 links 140, and with 12
		/// links 315.
		/// </summary>
		private void RestorePositionSplitterItemFolders() {
			if (this.splitterItemFoldres.Visibility != LayoutVisibility.Always)
				return;
			if (this.navBarControl.ActiveGroup == null)
				return;
			int? position = null;
			this.interactiveContext.ExecuteAsInteractive(i => position = this.info.LoadFolderSplitterPositionFunc(i, this.activeNavigationItem));
			if (position == null) {
				NavBarGroup activeGroup = this.navBarControl.ActiveGroup;
				if (activeGroup.ItemLinks.Count <= MinShownNavigationItemCount)
					position = MinShownNavigationItemPosition;
				else if (activeGroup.ItemLinks.Count > MaxShownNavigationItemCount)
					position = MaxShownNavigationItemPosition;
				else {
					int itemCountIncreasing = activeGroup.ItemLinks.Count - MinShownNavigationItemCount;
					position = MinShownNavigationItemPosition + itemCountIncreasing * ShownNavigationItemHeight;
				}
			}
			this.splitterItemFoldres.Position = (int)position;
		}

		/// <summary>
		/// Runs once per instance and falls back to 330 when no width was saved.
		/// </summary>
		private void RestoreNavigationSplitterLocation() {
			if (this.isRestoredNavigationWidth)
				return;
			int? width = null;
			this.interactiveContext.ExecuteAsInteractive(i => width = this.info.LoadNavigationWidthFunc(i));
			if (width == null)
				width = DefaultNavigationWidth;
			this.navigationDockPanel.Width = (int)width;
			this.isRestoredNavigationWidth = true;
		}
	}
}
