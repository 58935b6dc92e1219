/*
 * Holds one sales-quotes result: quoted volume, the company currency and an optional end date.
 */
using System;
using Nortavex.Controls.CompanySite;

namespace Nortavex.Controls.Explorer.DesktopItemViews.MarketingAndSales
{
	public class MySalesQuotesItemInfo : DesktopBaseItemInfo
	{
		public DateTime? End { get; set; }

		public Decimal QuotesVolumeValue { get; set; }

		public String CompanyCurrency { get; set; }
	}
}
