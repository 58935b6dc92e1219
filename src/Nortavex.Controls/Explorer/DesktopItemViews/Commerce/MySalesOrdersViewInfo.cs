/*
 * Carries what the host supplies to the sales-orders widget: captions, company and period filter
 * maps, the item loader, quote creation, per-column data delegates, fonts, padding, and delegates
 * that load and save settings. The desktop item keeps the instance and reads these members during
 * Init, column setup, loading and action building; the class itself has no behavior.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Threading.Tasks;
using System.Windows.Forms;
using Nortavex.Controls.CompanySite;
using Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind;
using OblaTec.BW2Browser;

namespace Nortavex.Controls.Explorer.DesktopItemViews.Commerce
{
    public class MySalesOrdersViewInfo : DesktopItemViewInfo
    {
        public MySalesOrdersViewInfo()
        {
        }

        public MySalesOrdersViewInfo(IDesktopItem desktopItem, NavigationItemInfo navigationItem)
            : base(desktopItem, navigationItem)
        {
        }

        public string SubjectCaption { get; set; }

        public string StartCaption { get; set; }

        public string EndCaption { get; set; }

        /// <summary>
        /// Keyed by company id; entries with an empty Name are not offered in the company picker.
        /// </summary>
        public IDictionary<int, EntityInfo> CompanyFilter { get; set; }

        public IDictionary<SalesTagetDateRangeWidgetFilter, CaptionInfo> PeriodFilter { get; set; }

        /// <summary>
        /// Receives the interactive context and the selected company id, and returns the rows for
        /// the card.
        /// </summary>
        public Func<IInteractive, int, Task<ICollection<MySalesOrdersItemInfo>>> GetItemsFunc { get; set; }

        public CaptionInfo CreateQuoteCaption { get; set; }

        public Func<IInteractive, Task> CreateQuoteAction { get; set; }

        public IDictionary<CaptionInfo, Func<IInteractive, MySalesOrdersItemInfo, Task>> ItemActions { get; set; }

        public Func<IInteractive, MySalesOrdersItemInfo, Task> OpenItemAction { get; set; }

        public Func<IInteractive, Task> CustomColumnDisplayText { get; set; }

        public Image FilterIcon { get; set; }

        public Func<object, object> OrderLabelColDataFunc { get; set; }

        public Func<object, object> InvoicedLabelColDataFunc { get; set; }

        public Func<object, object> PercentLabelColDataFunc { get; set; }

        public Func<object, object> OrderValueColDataFunc { get; set; }

        public Func<object, object> InvoicedValueColDataFunc { get; set; }

        public Func<object, object> PercentValueColDataFunc { get; set; }

        public Font ColCaptionFont { get; set; }

        /// <summary>
        /// Copied onto the OrderValue and InvoicedValue fields of the card.
        /// </summary>
        public Padding ValueColumnsPaddings { get; set; }

        public Action<MySalesOrdersSettingsInfo> SaveWidgetSettingsAction { get; set; }

        /// <summary>
        /// Called once in Init; the returned object is changed in place and later given to
        /// SaveWidgetSettingsAction.
        /// </summary>
        public Func<MySalesOrdersSettingsInfo> GetWidgetSettingsFunc { get; set; }
    }
}
