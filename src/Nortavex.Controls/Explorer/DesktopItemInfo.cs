using System.Collections.Generic;

namespace Nortavex.Controls.Explorer
{
    /// <summary>
    /// One widget of the desktop: its dock panel (ItemGuid, Text, Image), the widget itself
    /// (Instance), the navigation item its open button leads to and its tool bar actions.
    /// </summary>
    public class DesktopItemInfo : CaptionInfo
    {
        private DesktopItemActionButtonInfo refreshAction;

        private IEnumerable<DesktopItemActionInfo> actions;

        public DesktopItemInfo()
        {
        }

        /// <summary>
        /// The widget and the navigation item its open button leads to.
        /// </summary>
        public DesktopItemInfo(IDesktopItem desktopItem, NavigationItemInfo navigationItem)
        {
            Instance = desktopItem;
            NavigationItem = navigationItem;
        }

        /// <summary>
        /// GUID text; the dock panel's ID.
        /// </summary>
        public string ItemGuid { get; set; }

        public IDesktopItem Instance { get; set; }

        public NavigationItemInfo NavigationItem { get; set; }

        public bool IsVisible { get; set; }

        /// <summary>
        /// Adds the open button that navigates to NavigationItem.
        /// </summary>
        public bool AddToolBarOpenAction { get; set; }

        /// <summary>
        /// Unless set, the widget's own refresh action, taken once so its image can be replaced.
        /// </summary>
        public DesktopItemActionButtonInfo RefreshAction
        {
            get => refreshAction ?? (refreshAction = Instance?.GetRefreshAction());
            set => refreshAction = value;
        }

        /// <summary>
        /// Unless set, the widget's own tool bar actions.
        /// </summary>
        public IEnumerable<DesktopItemActionInfo> Actions
        {
            get => actions ?? (actions = Instance?.GetDesktopItemActions());
            set => actions = value;
        }
    }
}
