/*
 * Plain data row for one opportunity. The widget grid binds to its dates, name, probability,
 * customer, volume and status by property name.
 */
namespace Nortavex.Controls.Explorer.DesktopItemViews.MarketingAndSales
{
    using System;

    public class MyOpportunitiesItemInfo : DesktopBaseItemInfo
    {
        public DateTime StartDate { get; set; }
        
        public DateTime EndDate { get; set; }

        public string OpportunityName { get; set; }

        public long OpportunityID { get; set; }

        /// <summary>
        /// Shown in the grid through PercentValueColDataFunc instead of as a raw number.
        /// </summary>
        public int Probability { get; set; }

        public string CustomerName { get; set; }

        public string ContactName { get; set; }

        public long OpportunityVolume { get; set; }
        
        public string Status { get; set; }
    }
}
