/*
 * Holds the settings and callbacks an explorer control needs: captions, images, texts and a base
 * color, plus delegates through which data, views, folders, notifications and user settings are
 * loaded and saved. The class has no behaviour of its own, so every value is whatever the code
 * that builds it assigns. Any delegate left unset stays null.
 */
using OblaTec.BW2Browser;
using Nortavex.Controls.Explorer.NotificationCenter;
using Nortavex.ObjectModel;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Threading.Tasks;

namespace Nortavex.Controls.Explorer
{
    /// <summary>
    /// No access modifier is given, so the class is internal and only usable inside its own
    /// assembly.
    /// </summary>
    class ExplorerControlInfo
    {
        public CaptionInfo FullCollapseFoldersInfo { get; set; }
        public CaptionInfo FullExpandFoldersInfo { get; set; }
        public CaptionInfo CollapseFolderInfo { get; set; }
        public CaptionInfo ExpandFolderInfo { get; set; }
        public Image DesktopNavigationImage { get; set; }
        public Image DesktopRefreshImage { get; set; }
        public string WidgetsPageText { get; set; }
        public CaptionInfo FavoritesLayout { get; set; }
        public CaptionInfo ShowNotificationsActionInfo { get; set; }
        /// <summary>
        /// The id and the translation text below are stored as given; nothing here links or checks
        /// them.
        /// </summary>
        public long ClosedNotificationViewId { get; set; }
        public string ClosedNotificationTranslation { get; set; }
        public Color BaseColor { get; set; }
        public Action<NavigationGroupInfo> ActiveGroupChangeAction { get; set; }
        /// <summary>
        /// Most lookups return a Task, so any caller has to await the delegate rather than read a
        /// value straight away.
        /// </summary>
        public Func<IInteractive, NavigationGroupInfo, Task<NavigationItemInfo>> GetActiveItemForShowFunc { get; set; }
        public Func<IInteractive, NavigationItemInfo, NavigationControlInfo, Task<INavigationItemView>> GetViewForShowFunc { get; set; }
        public Func<IInteractive, NavigationItemInfo, ICollection<NavigationItemActionInfo>> GetNavigationItemActionsFunc { get; set; }
        public Func<IInteractive, NavigationItemFolderInfo, Task> SetFolderViewForShowAction { get; set; }
        /// <summary>
        /// Takes a long and a sequence of ItemUniqueId values, and its Task completes when the
        /// delegate's own work ends.
        /// </summary>
        public Func<IInteractive, long, IEnumerable<ItemUniqueId>, Task> SetFolderAction { get; set; }
        public Func<IInteractive, NavigationItemFolderInfo, IEnumerable<INavigationItemFolderMenuItem>> GetNavigationItemFolderMenuItemsFunc {  get; set; }
        public Func<IInteractive, Task<IEnumerable<DesktopGroupInfo>>> GetDesktopGroupsFunc { 
            get;
            set;
        }
        /// <summary>
        /// The only contract is the signature, so a caller must pass a string, a stream writer, a
        /// stream factory and a plain action, in that order.
        /// </summary>
        public Action<string, Action<Stream>, Func<string, Stream>, Action> LoadUserSettingsAction { get; set; }
        public Action<string, Action<Stream>> SaveUserSettingsAction { get; set; }
        public Action<IInteractive, IEnumerable<NavigationItemInfo>, IEnumerable<NavigationItemInfo>> InitNavigationItemsAction { get; set; }
        public Func<IInteractive, NavigationItemInfo, Task<NavigationItemFolderList>> GetItemFoldersFunc { get; set; }

        /// <summary>
        /// The nullable int lets null pass through both load and save, as well as a position.
        /// </summary>
        public Func<IInteractive, NavigationItemInfo, int?> LoadFolderSplitterPositionFunc { get; set; }
        public Action<IInteractive, NavigationItemInfo, int?> SaveFolderSplitterPositionAction { get; set; }

        public Func<IInteractive, int?> LoadNavigationWidthFunc { get; set; }
        public Action<IInteractive, int?> SaveNavigationWidthAction { get; set; }
        public Func<IInteractive, Task<IEnumerable<INotificationView>>> GetNotificationViewsFunc { get; set; }
		public Action<IInteractive, NotificationCenterUserSettings> SaveNotificationCenterUserSettingsAction { get; set; }
		public Func<IInteractive, Task<NotificationCenterUserSettings>> LoadNotificationCenterUserSettingsFunc { get; set; }
		public Func<IInteractive, Task<IEnumerable<StatusBarItemInfo>>> GetStatusItemsFunc { get; set; }
		public Func<IInteractive, Task> InitNotificationServiceAction { get; set; }
        /// <summary>
        /// Maps a long id to an int order; SaveFavoritesOrderAction receives the ids as a
        /// collection.
        /// </summary>
        public Func<IInteractive, long, int> GetFavoriteItemOrderFunc { get; set; }
        public Func<IInteractive, ICollection<long>, Task> SaveFavoritesOrderAction { get; set; }
        /// <summary>
        /// Adds or removes icon indicator on all windows.
        /// </summary>
        public Action<int> UpdateOverlayIconAction { get; set; }
        /// <summary>
        /// Takes no arguments, so any state it needs must come from elsewhere.
        /// </summary>
        public Action InitUnreadInboxEmailsCounter { get; set; }
    }
}
