using OblaTec.BW2Browser;
using DevExpress.XtraBars;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using Nortavex.Controls.CompanySite;
using Nortavex.Controls.ListOfItems.Card;
using Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind;

namespace Nortavex.Controls.Explorer.DesktopItemViews.MarketingAndSales
{
	/// <summary>
	/// Configuration handed to MySalesTargetsDesktopItem, including company and period filters.
	/// </summary>
	public class MySalesTargetsViewInfo : DesktopItemViewInfo
	{
		public MySalesTargetsViewInfo()
		{
		}

		public MySalesTargetsViewInfo(IDesktopItem desktopItem, NavigationItemInfo navigationItem)
		: base(desktopItem, navigationItem)
		{
		}

        public string SubjectCaption { get; set; }

        public string StartCaption { get; set; }

        public string EndCaption { get; set; }

        public IDictionary<int, EntityInfo> CompanyFilter { get; set; }

        /// <summary>
        /// Must contain the saved SelectedDateRangeFilter, because the widget looks it up with
        /// First.
        /// </summary>
        public IDictionary<SalesTagetDateRangeWidgetFilter, CaptionInfo> PeriodFilter { get; set; }

		public Image FilterIcon { get; set; }
	
		/// <summary>
		/// Arguments are the interactive context, the company id and the selected period.
		/// </summary>
		public Func<IInteractive, int, SalesTagetDateRangeWidgetFilter, System.Threading.Tasks.Task<ICollection<MySalesTargetsItemInfo>>> GetItemsFunc { get; set; }
	
		public Func<Object, Object> TargetsLabelColDataFunc { get; set; }
		
		public Func<Object, Object> TargetsValueColDataFunc { get; set; }
		
		public Func<Object, Object> ActualLabelColDataFunc { get; set; }
		
		public Func<Object, Object> ActualValueColDataFunc { get; set; }
		
		public Func<Object, Object> PercentLabelColDataFunc { get; set; }
		
		public Func<Object, Object> PercentValueColDataFunc { get; set; }
	
		public Font ColCaptionFont { get; set; }
		
		/// <summary>
		/// Applied only to the TargetsValue column.
		/// </summary>
		public Padding ValueColumnsPaddings { get; set; }

        public Action<MySalesTargetsSettingsInfo> SaveWidgetSettingsAction { get; set; }

        /// <summary>
        /// Read once in Init; returning null breaks every later filter access.
        /// </summary>
        public Func<MySalesTargetsSettingsInfo> GetWidgetSettingsFunc { get; set; }
	}
}
