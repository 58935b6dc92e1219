/*
 * Holds the setup for an open sales quotes widget: captions, company and period filter choices,
 * and delegates that fetch rows, create a quote, open or act on a row, and format value columns.
 * It has no logic. The widget reads what it needs from here, and the settings pair lets it load
 * and store its own state. Both constructors are kept so the object can be built empty and filled
 * through properties, or tied to a desktop item and navigation entry through the base class.
 */
namespace Nortavex.Controls.Explorer.DesktopItemViews.MarketingAndSales
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Threading.Tasks;
    using System.Windows.Forms;
    using OblaTec.BW2Browser;
    using Nortavex.Controls.CompanySite;
    using Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind;

    public class MyOpenSalesQuotesViewInfo : DesktopItemViewInfo
    {
        public MyOpenSalesQuotesViewInfo()
        {
        }

        public MyOpenSalesQuotesViewInfo(IDesktopItem desktopItem, NavigationItemInfo navigationItem)
           : base(desktopItem, navigationItem)
        {
        }

        public string SubjectCaption { get; set; }

        public string StartCaption { get; set; }

        public string EndCaption { get; set; }
        
        public IDictionary<int, EntityInfo> CompanyFilter { get; set; }
        
        public IDictionary<OpenSalesQuotesDateRangeFilter, CaptionInfo> PeriodFilter { get; set; }
        /// <summary>
        /// Row source: given an interactive context, an int and a date-range filter, it returns the
        /// rows to show.
        /// </summary>
        public Func<IInteractive, int, OpenSalesQuotesDateRangeFilter, Task<ICollection<MyOpenSalesQuotesItemInfo>>> GetItemsFunc { get; set; }

        public CaptionInfo CreateQuoteCaption { get; set; }

        public Func<IInteractive, Task> CreateQuoteAction { get; set; }

        /// <summary>
        /// Extra per-row commands, each keyed by the caption it is shown with and called with the
        /// row it applies to.
        /// </summary>
        public IDictionary<CaptionInfo, Func<IInteractive, MyOpenSalesQuotesItemInfo, Task>> ItemActions { get; set; }

        public Func<IInteractive, MyOpenSalesQuotesItemInfo, Task> OpenItemAction { get; set; }

        public Func<IInteractive, Task> CustomColumnDisplayText { get; set; }

        public Image FilterIcon { get; set; }

        /// <summary>
        /// These label and value delegates have the same object-to-object shape that the
        /// opportunities widget passes as unbound column data, so each one maps a row value to the
        /// value shown in its column.
        /// </summary>
        public Func<object, object> SummLabelColDataFunc { get; set; }

        public Func<object, object> InvoiceLabelColDataFunc { get; set; }

        public Func<object, object> PercentLabelColDataFunc { get; set; }

        public Func<object, object> SummValueColDataFunc { get; set; }

        public Func<object, object> InvoiceValueColDataFunc { get; set; }

        public Func<object, object> PercentValueColDataFunc { get; set; }

        public Font ColCaptionFont { get; set; }

        public Padding ValueColumnsPaddings { get; set; }

        /// <summary>
        /// Paired with GetWidgetSettingsFunc so the widget can read its settings when it starts and
        /// write them back later.
        /// </summary>
        public Action<MyOpenSalesQuotesSettingsInfo> SaveWidgetSettingsAction { get; set; }
        
        public Func<MyOpenSalesQuotesSettingsInfo> GetWidgetSettingsFunc { get; set; }
    }
}
