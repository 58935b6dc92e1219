using OblaTec.BW2Browser;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Layout.Events;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Threading.Tasks;
using System.Windows.Forms;
using Nortavex.Controls.CompanySite;
using Nortavex.Controls.Explorer.DesktopItemViews.Helper;
using Nortavex.Controls.ListOfItems;
using Nortavex.Controls.ListOfItems.Card;
using EditButtons = DevExpress.XtraEditors.Controls;
using RepositoryItemImageComboBox = DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox;

namespace Nortavex.Controls.Explorer.DesktopItemViews.Finances
{
    /// <summary>
    /// Serializable so the chosen company can be stored with the widget settings. Null means no
    /// company has been chosen yet.
    /// </summary>
    [Serializable]
    public class ReceivablesPaymentsSettingsInfo
    {
        public int? SelectedCompanyValue { get; set; }
    }
    /// <summary>
    /// Serializable settings for the overdue variant, with the same null meaning.
    /// </summary>
    [Serializable]
    public class OverdueReceivablesPaymentsSettingsInfo
    {
        public int? SelectedCompanyValue { get; set; }
    }
    /// <summary>
    /// One data row for the card. The values are decimals so currency amounts keep their exact
    /// precision.
    /// </summary>
    public class ReceivablesPaymentsItemInfo : DesktopBaseItemInfo
    {
        /// <summary>
        /// Overdue receivables value
        /// </summary>
        public decimal OverdueReceivablesValue { get; set; }
        /// <summary>
        /// Overdue payables vlaue
        /// </summary>
        public decimal OverduePayablesValue { get; set; }
        /// <summary>
        /// Company Currency
        /// </summary>
        public string CompanyCurrency { get; set; }
    }
    /// <summary>
    /// Configuration for the receivables and payables widget. All delegates are supplied by the
    /// host and called by the desktop item.
    /// </summary>
    public class ReceivablesPaymentsViewInfo : DesktopItemViewInfo
    {
        public ReceivablesPaymentsViewInfo() { }
        public ReceivablesPaymentsViewInfo(IDesktopItem desktopItem, NavigationItemInfo navigationItem) : base(desktopItem, navigationItem) { }
        /// <summary>
        /// Company filter control collection
        /// Key for selection value
        /// Value for filter text
        /// </summary>
        public IDictionary<int, EntityInfo> CompanyFilter { get; set; }
        /// <summary>
        /// Returns collection of receivables and payables items based on selected company
        /// </summary>
        public Func<IInteractive, int, Task<ICollection<ReceivablesPaymentsItemInfo>>> GetItemsFunc { get; set; }
        /// <summary>
        /// Collection of item action captions (key) and actions (value) to be performed
        /// </summary>
        public IDictionary<CaptionInfo, Func<IInteractive, ReceivablesPaymentsItemInfo, Task>> ItemActions { get; set; }
        /// <summary>
        /// Open Accounts receivable
        /// </summary>
        public Func<IInteractive, Task> OpenReceivablesItemAction { get; set; }
        /// <summary>
        /// open Accounts Payable
        /// </summary>
        public Func<IInteractive, Task> OpenPayableItemAction { get; set; }
        /// <summary>
        /// Custom displaying of field
        /// </summary>
        public Func<IInteractive, Task> CustomColumnDisplayText { get; set; }
        /// <summary>
        /// Filter icon
        /// </summary>
        public Image FilterIcon { get; set; }
        /// <summary>
        /// Receivables label column data func
        /// </summary>
        public Func<object, object> ReceivablesLabelColDataFunc { get; set; }
        /// <summary>
        /// Payable label column data func
        /// </summary>
        public Func<object, object> PayableLabelColDataFunc { get; set; }
        /// <summary>
        /// Receivables value column data func
        /// </summary>
        public Func<object, object> ReceivablesValueColDataFunc { get; set; }
        /// <summary>
        /// Payable value column data func
        /// </summary>
        public Func<object, object> PayableValueColDataFunc { get; set; }
        /// <summary>
        /// Font used in Header &amp; Value Column
        /// </summary>
        public Font ColCaptionFont { get; set; }
        /// <summary>
        /// Column padding for controlling card view column width
        /// </summary>
        public Padding ValueColumnsPaddings { get; set; }
        /// <summary>
        /// Gotopayable icon
        /// </summary>
        public Image OpenPayableIcon { get; set; }
        /// <summary>
        ///Goto receivable icon
        /// </summary>
        public Image OpenReceivablesIcon { get; set; }
        /// <summary>
        /// Invoke save widget settings
        /// </summary>
        public Action<ReceivablesPaymentsSettingsInfo> SaveWidgetSettingsAction { get; set; }
        /// <summary>
        /// Invoke get widget settings
        /// </summary>
        public Func<ReceivablesPaymentsSettingsInfo> GetWidgetSettingsFunc { get; set; }
    }
}
