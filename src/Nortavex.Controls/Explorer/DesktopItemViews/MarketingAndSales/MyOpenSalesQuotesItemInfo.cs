/*
 * Plain data row for one open sales quote, carrying a sum, an invoiced amount, a percentage, an
 * optional end date and a currency text.
 */
namespace Nortavex.Controls.Explorer.DesktopItemViews.MarketingAndSales
{
    using System;

    public class MyOpenSalesQuotesItemInfo : DesktopBaseItemInfo
    {
        public decimal SummValue { get; set; }

        public DateTime? End { get; set; }
        
        public decimal InvoicedValue { get; set; }

        public decimal PersentagesValue { get; set; }

        public string CompanyCurrency { get; set; }
    }
}
