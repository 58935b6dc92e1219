/*
 * Holds everything the explorer needs from its host: delegate properties that load data, views,
 * settings and menus for an IInteractive, fixed images, captions and colors, and public methods
 * that let the host push changes back. Each change method raises a matching internal event, which
 * the explorer subscribes to. A method whose event has no subscriber does nothing, so changes
 * pushed before the explorer subscribes have no effect. The class only stores and forwards these
 * values, and it checks none of them for null.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Threading.Tasks;
using OblaTec.BW2Browser;
using Nortavex.BW2Client.Extensions.MenuActions;
using Nortavex.Controls.Explorer.NotificationCenter;
using Nortavex.Utils;

// ReSharper disable once CheckNamespace

namespace Nortavex.Controls.Explorer
{
    public class ExplorerInfo
    {
        /// <summary>
        /// Raised by AddCreateAction with the new action and the group key it was given.
        /// </summary>
        internal event Action<MainMenuActionItemInfo, string> OnAddedCreateAction;

        /// <summary>
        /// Raised by RemoveCreateAction with the action key and the group key, passed on unchanged.
        /// </summary>
        internal event Action<string, string> OnRemovedCreateAction;

        public Func<IInteractive, Task<string>> GetTitleFunc { get; set; }

        public Func<IInteractive, Task<Icon>> GetIconFunc { get; set; }

        public Func<IInteractive, Task<Image>> GetOverlayIconFunc { get; set; }

        public Func<IInteractive, Task<IEnumerable<DesktopGroupInfo>>> GetDesktopGroupsFunc { get; set; }

        public Func<IInteractive, Task<MainMenuInfo>> GetMainMenuFunc { get; set; }

        public Func<IInteractive, Task<MainMenuEntity>> GetMainMenuItemFunc { get; set; }

        public Func<IInteractive, NavigationGroupInfo, Task<NavigationItemInfo>> GetActiveItemForShowFunc { get; set; }

        public Func<IInteractive, NavigationItemInfo, NavigationControlInfo, Task<INavigationItemView>> GetViewForShowFunc { get; set; }

        public Func<IInteractive, NavigationItemInfo, Task<NavigationItemFolderList>> GetItemFoldersFunc { get; set; }

        public Func<IMenuItemsProvider, IEnumerable<MenuActionsPageInfo>> GetMenuActionsPagesFunc { get; set; }

        public Func<IInteractive, NavigationItemFolderInfo, Task> SetFolderViewForShowAction { get; set; }

        /// <summary>
        /// Takes a string and a callback that receives a Stream. The class only stores the delegate
        /// and never calls it itself.
        /// </summary>
        public Action<string, Action<System.IO.Stream>> SaveUserSettingsAction { get; set; }

        public Action<string, Action<System.IO.Stream>, Func<string, System.IO.Stream>, Action> LoadUserSettingsAction { get; set; }

        /// <summary>
        /// Gets a long and a set of ObjectModel.ItemUniqueId values and returns a Task, so callers
        /// can await it.
        /// </summary>
        public Func<IInteractive, long, IEnumerable<ObjectModel.ItemUniqueId>, Task> SetFolderAction { get; set; }

        public Action<IInteractive, IEnumerable<NavigationItemInfo>, IEnumerable<NavigationItemInfo>> InitNavigationItemsAction { get; set; }

        public Func<IInteractive, NavigationItemInfo, ICollection<NavigationItemActionInfo>> GetNavigationItemActionsFunc { get; set; }

        /// <summary>
        /// Returns a bool for the current IInteractive. The class does not define what is done with
        /// the answer.
        /// </summary>
        public Func<IInteractive, bool> ViewClosingFunc { get; set; }

        /// <summary>
        /// Takes an int alongside the IInteractive and returns a bool. Its meaning is left to the
        /// code that calls it.
        /// </summary>
        public Func<IInteractive, int, bool> CanCloseApplicationFunc { get; set; }

        public Func<IInteractive, NavigationItemFolderInfo, IEnumerable<INavigationItemFolderMenuItem>> GetNavigationItemFolderMenuItemsFunc { get; set; }

        public Func<IInteractive, NavigationItemInfo, int?> LoadFolderSplitterPositionFunc { get; set; }

        public Action<IInteractive, NavigationItemInfo, int?> SaveFolderSplitterPositionAction { get; set; }

        public Func<IInteractive, int?> LoadNavigationWidthFunc { get; set; }

        public Action<IInteractive, int?> SaveNavigationWidthAction { get; set; }

        public Func<IInteractive, Task<IEnumerable<INotificationView>>> GetNotificationViewsFunc { get; set; }

        public Action<IInteractive, NotificationCenterUserSettings> SaveNotificationCenterUserSettingsAction { get; set; }

        public Func<IInteractive, Task<NotificationCenterUserSettings>> LoadNotificationCenterUserSettingsFunc { get; set; }

        public Func<IInteractive, IEnumerable<MenuItemInfo>> GetHomePopupItemsFunc { get; set; }

        public Func<IInteractive, Task<IEnumerable<StatusBarItemInfo>>> GetStatusItemsFunc { get; set; }

        public Func<IInteractive, Task> InitNotificationServiceAction { get; set; }

        public Func<ExplorerSettings> LoadExplorerSettingsFunc { get; set; }

        public Action<ExplorerSettings> SaveExplorerSettingsAction { get; set; }

        public Func<IInteractive, Task> OnStartedFunc { get; set; }

        public Func<IInteractive, long, int> GetFavoriteItemOrderFunc { get; set; }

        public Func<IInteractive, ICollection<long>, Task> SaveFavoritesOrderAction { get; set; }
        /// <summary>
        /// Set once by the host. A change to the icon does not notify anyone by itself, and
        /// ChangeIcon must be called to raise OnIconChanged.
        /// </summary>
        public Icon Icon { get; set; }

        public Image HomeImage { get; set; }

        public Image DesktopNavigationImage { get; set; }

        public Image DesktopRefreshImage { get; set; }

        public string WidgetsPageText { get; set; }

        public CaptionInfo FullCollapseFoldersInfo { get; set; }

        public CaptionInfo FullExpandFoldersInfo { get; set; }

        public CaptionInfo CollapseFolderInfo { get; set; }

        public CaptionInfo ExpandFolderInfo { get; set; }

        public CaptionInfo FavoritesLayout { get; set; }

        public CaptionInfo ShowNotificationsActionInfo { get; set; }

        /// <summary>
        /// A plain stored value with no change notification, so setting it later does not notify
        /// the explorer.
        /// </summary>
        public Color BaseColor { get; set; }

        public long ClosedNotificationViewId { get; set; }

        public string ClosedNotificationTranslation { get; set; }

        public void AddCreateAction(MainMenuActionItemInfo info, string groupKey)
        {
            // Null-conditional invoke: with no subscriber, the call is ignored and nothing is
            // queued for later.
            OnAddedCreateAction?.Invoke(info, groupKey);
        }

        /// <summary>
        /// Удалить действие создания объекта
        /// </summary>
        /// <param name="key">Код действия создания</param>
        /// <param name="groupKey">Группа создания (null для удаления из всех групп)</param>
        public void RemoveCreateAction(string key, string groupKey)
        {
            OnRemovedCreateAction?.Invoke(key, groupKey);
        }

        /// <summary>
        /// Carries no arguments. ChangeTitle only signals, and the event itself delivers no new
        /// title.
        /// </summary>
        internal event Action OnTitleChanged;

        public void ChangeTitle()
        {
            OnTitleChanged?.Invoke();
        }

        internal event Action OnIconChanged;

        public void ChangeIcon()
        {
            OnIconChanged?.Invoke();
        }

        /// <summary>
        /// The bool passed to ChangeOpacity is forwarded unchanged to subscribers.
        /// </summary>
        internal event Action<bool> OnOpacityChanged;

        public void ChangeOpacity(bool isTransparent)
        {
            OnOpacityChanged?.Invoke(isTransparent);
        }

        /// <summary>
        /// Raised by AddToFavorites with the given item. This class keeps no favorites list of its
        /// own.
        /// </summary>
        internal event Action<NavigationItemInfo> OnAddedFavorites;

        public void AddToFavorites(NavigationItemInfo info)
        {
            OnAddedFavorites?.Invoke(info);
        }

        internal event Action<NavigationItemInfo> OnRemovedFavorites;

        public void RemoveFromFavorites(NavigationItemInfo info)
        {
            OnRemovedFavorites?.Invoke(info);
        }

        /// <summary>
        /// ShowAlertView forwards the item to subscribers and stores nothing here.
        /// </summary>
        internal event Action<AlertViewItem> OnShowAlertView;

        public void ShowAlertView(AlertViewItem item)
        {
            OnShowAlertView?.Invoke(item);
        }

        /// <summary>
        /// Raised by NavigationControlRefresh with no arguments, as a plain signal.
        /// </summary>
        internal event Action OnNavigationRefresh;

        public void NavigationControlRefresh()
        {
            OnNavigationRefresh?.Invoke();
        }

        /// <summary>
        /// A settable delegate rather than an event, so assigning it replaces any previous handler
        /// instead of adding to it.
        /// </summary>
        public Action<int> OnUnreadNotificationsCountChanged { get; set; }

        /// <summary>
        /// Also a single delegate property. It may be null, and this class never invokes it.
        /// </summary>
        public Action InitUnreadInboxEmailsCounter { get; set; }
    }
}
