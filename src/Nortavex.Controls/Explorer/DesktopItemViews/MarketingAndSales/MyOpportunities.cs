/*
 * Holds the column caption texts for an opportunities grid and settings classes for several sales
 * widgets, each storing a widget's filter choices such as company, date range or period. The
 * settings classes carry no logic, and the Serializable attribute lets standard .NET serialization
 * persist them.
 */
using System;
using Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind;

namespace Nortavex.Controls.Explorer.DesktopItemViews.MarketingAndSales
{
	public class MyOpportunitiesColumnCaptions
	{
		public string StartDate { get; set; }
		public string EndDate { get; set; }
		public string OpportunityName { get; set; }
		public string Probability { get; set; }
		public string CustomerName { get; set; }
		public string OpportunityVolume { get; set; }
		public string Status { get; set; }
	}


    [Serializable]
    public class MySalesTripsSettingsInfo
    {
        public DateRangeFilter SelectedDateRangeFilter { get; set; }
    }

    [Serializable]
    public class MySalesTargetsSettingsInfo
    {
        public int? SelectedCompanyId { get; set; }
        public SalesTagetDateRangeWidgetFilter SelectedDateRangeFilter { get; set; }
    }

    [Serializable]
    public class MySalesQuotesSettingsInfo
    {
        /// <summary>
        /// A null company id means no company is chosen.
        /// </summary>
        public int? SelectedCompanyId { get; set; } = null;
    }

    [Serializable]
    public class MyOpportunitiesSettingsInfo
	{
		public MyOpportunityPeriodFilter PeriodFilterKind { get; set; }
		public long StatusFilterKindId { get; set; }
		/// <summary>
		/// Grid layout kept as a string so it is saved along with the filters.
		/// </summary>
		public string GridLayout { get; set; }
	}

    [Serializable]
    public class MyOpenSalesQuotesSettingsInfo
    {
        public int? SelectedCompanyId { get; set; }
        /// <summary>
        /// Starts on Today until a saved value replaces it.
        /// </summary>
        public OpenSalesQuotesDateRangeFilter SelectedDateRangeFilter { get; set; } = OpenSalesQuotesDateRangeFilter.Today;
    }
}
