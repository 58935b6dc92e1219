/*
 * Carries what the sales-quotes widget needs from its host: captions, a company list, an icon, a
 * font, padding, and delegates. The delegates load items, create a quote, produce card text, and
 * read or store the widget settings. The desktop item calls these members as it runs.
 */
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
	public class MySalesQuotesViewInfo : DesktopItemViewInfo
	{
		public MySalesQuotesViewInfo()
		{
		}

		public MySalesQuotesViewInfo(IDesktopItem desktopItem, NavigationItemInfo navigationItem)
		: base(desktopItem, navigationItem)
		{
		}

        public string SubjectCaption { get; set; }

        public string StartCaption { get; set; }

        public string EndCaption { get; set; }

        /// <summary>
        /// Keys are the company ids passed to GetItemsFunc. Entries with an empty Name are not
        /// offered in the picker.
        /// </summary>
        public IDictionary<int, EntityInfo> CompanyFilter { get; set; }

        public IDictionary<DateRangeFilter, CaptionInfo> FilterCaptions { get; set; }

        /// <summary>
        /// Called with the interactive context and the selected company id. Its result becomes the
        /// card view model.
        /// </summary>
        public Func<IInteractive, int, System.Threading.Tasks.Task<ICollection<MySalesQuotesItemInfo>>> GetItemsFunc { get; set; }

		public CaptionInfo CreateQuoteCaption { get; set; }

		public Func<IInteractive, System.Threading.Tasks.Task> CreateQuoteAction { get; set; }

		public IDictionary<CaptionInfo, Func<IInteractive, MySalesQuotesItemInfo, System.Threading.Tasks.Task>> ItemActions { get; set; }
		
		public Func<IInteractive, MySalesQuotesItemInfo, System.Threading.Tasks.Task> OpenItemAction { get; set; }

		public Func<IInteractive, System.Threading.Tasks.Task> CustomColumnDisplayText { get; set; }

        public Image FilterIcon { get; set; }
		
		public Func<Object, Object> QuotesLabelColDataFunc { get; set; }
		
		public Func<Object, Object> QuotesValueColDataFunc { get; set; }
		
		public Font ColCaptionFont { get; set; }
		
		public Padding ValueColumnsPaddings { get; set; }

        public Action<MySalesQuotesSettingsInfo> SaveWidgetSettingsAction { get; set; }

        public Func<MySalesQuotesSettingsInfo> GetWidgetSettingsFunc { get; set; }
	}
}
