/*
 * Holds the row type and view settings for the sales-targets widget. MySalesTargetsItemInfo
 * carries one result with target, actual and percentage amounts plus currency.
 * MySalesTargetsViewInfo supplies the company and period lists, the loading delegate, six card
 * text delegates, font, padding and settings accessors, which MySalesTargetsDesktopItem calls.
 */
using OblaTec.BW2Browser;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Threading.Tasks;
using System.Windows.Forms;
using Nortavex.Controls.CompanySite;
using Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind;

namespace Nortavex.Controls.Explorer.DesktopItemViews.MarketingAndSales
{
    /// <summary>
    /// Values for a targets card. The value column field names in the desktop item match
    /// TargetsValue, ActualValue and PersentagesValue.
    /// </summary>
    public class MySalesTargetsItemInfo : DesktopBaseItemInfo
    {
        public DateTime? End { get; set; }

        public decimal TargetsValue { get; set; }

        public decimal ActualValue { get; set; }

        public decimal PersentagesValue { get; set; }

        public string CompanyCurrency { get; set; }
    }

    public class MySalesTargetsViewInfo : DesktopItemViewInfo
    {
        public MySalesTargetsViewInfo()
        {

        }

        public MySalesTargetsViewInfo(IDesktopItem desktopItem,
                                                   NavigationItemInfo navigationItem) : base(desktopItem, navigationItem)
        {

        }

        public string SubjectCaption { get; set; }

        public string StartCaption { get; set; }

        public string EndCaption { get; set; }

        public IDictionary<int, EntityInfo> CompanyFilter { get; set; }

        /// <summary>
        /// Its keys become the period picker's values, so the saved SelectedDateRangeFilter has to
        /// be one of them.
        /// </summary>
        public IDictionary<SalesTagetDateRangeWidgetFilter, CaptionInfo> PeriodFilter { get; set; }

        /// <summary>
        /// Receives the interactive context, the company id and the period. LoadData and the period
        /// picker both call it.
        /// </summary>
        public Func<IInteractive, int, SalesTagetDateRangeWidgetFilter, Task<ICollection<MySalesTargetsItemInfo>>> GetItemsFunc { get; set; }

        public CaptionInfo CreateQuoteCaption { get; set; }

        public Func<IInteractive, Task> CreateQuoteAction { get; set; }

        public IDictionary<CaptionInfo, Func<IInteractive, MySalesTargetsItemInfo, Task>> ItemActions { get; set; }

        public Func<IInteractive, MySalesTargetsItemInfo, Task> OpenItemAction { get; set; }

        public Func<IInteractive, Task> CustomColumnDisplayText { get; set; }

        public Image FilterIcon { get; set; }

        /// <summary>
        /// The six delegates below pair up into label and value texts for targets, actual and
        /// percent, matching the column order the desktop item adds them in.
        /// </summary>
        public Func<object, object> TargetsLabelColDataFunc { get; set; }

        public Func<object, object> ActualLabelColDataFunc { get; set; }

        public Func<object, object> PercentLabelColDataFunc { get; set; }

        public Func<object, object> TargetsValueColDataFunc { get; set; }

        public Func<object, object> ActualValueColDataFunc { get; set; }

        public Func<object, object> PercentValueColDataFunc { get; set; }

        public Font ColCaptionFont { get; set; }

        public Padding ValueColumnsPaddings { get; set; }

        public Action<MySalesTargetsSettingsInfo> SaveWidgetSettingsAction { get; set; }

        public Func<MySalesTargetsSettingsInfo> GetWidgetSettingsFunc { get; set; }
    }
}
