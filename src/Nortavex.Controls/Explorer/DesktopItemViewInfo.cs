using Nortavex.BW2Client.Extensions;

namespace Nortavex.Controls.Explorer
{
    /// <summary>
    /// Base of the widgets' view infos: the widget and the navigation item it belongs to, and the
    /// context in which the widget runs its interactive actions.
    /// </summary>
    public class DesktopItemViewInfo : DesktopItemInfo
    {
        public DesktopItemViewInfo()
        {
        }

        public DesktopItemViewInfo(IDesktopItem desktopItem, NavigationItemInfo navigationItem)
        {
            Instance = desktopItem;
            NavigationItem = navigationItem;
        }

        public OblaTec.BW2Browser.BusinessObjects.BusinessItem BusinessItem { get; set; }
    }
}
