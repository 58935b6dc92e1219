/*
 * Configuration the host fills in for the service-orders grid: status filter captions, the row
 * loader, creating and opening orders, delegates that load and save settings, the link font and
 * the five column header texts. The desktop item reads these during Init, grid setup, loading and
 * action building.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Threading.Tasks;
using OblaTec.BW2Browser;

namespace Nortavex.Controls.Explorer.DesktopItemViews.ServiceManagement
{
    public class MyServiceOrdersViewInfo : DesktopItemViewInfo
    {
        public MyServiceOrdersViewInfo()
        {
        }

        public MyServiceOrdersViewInfo(IDesktopItem desktopItem, NavigationItemInfo navigationItem)
            : base(desktopItem, navigationItem)
        {
        }

        /// <summary>
        /// Keys are the filter ids passed to GetItemsFunc; the first entry is used when the stored
        /// id is 0.
        /// </summary>
        public IDictionary<long, CaptionInfo> FilterStatusCaptions { get; set; }

        public Func<IInteractive, long, Task<ICollection<MyServiceOrdersItemInfo>>> GetItemsFunc { get; set; }

        public CaptionInfo CreateServiceOrdersCaption { get; set; }

        public Func<IInteractive, Task> CreateServiceOrdersAction { get; set; }

        public Func<IInteractive, MyServiceOrdersItemInfo, Task> OpenItemAction { get; set; }

        public Image FilterIcon { get; set; }

        public Action<MyServiceOrdersSettingsInfo> SaveWidgetSettingsAction { get; set; }

        public Func<MyServiceOrdersSettingsInfo> GetWidgetSettingsFunc { get; set; }

        /// <summary>
        /// Applied to the ServiceOrderNumber column, the one that opens an order on a left click.
        /// </summary>
        public Font ColLinkFont { get; set; }

        public string DateColCaption { get; set; }

        public string ServiceOrderNumberColCaption { get; set; }

        public string AddressColCaption { get; set; }

        public string ContactColCaption { get; set; }

        public string SubjectColCaption { get; set; }
    }
}
