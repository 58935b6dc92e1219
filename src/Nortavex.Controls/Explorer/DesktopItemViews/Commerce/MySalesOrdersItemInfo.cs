/*
 * Holds one sales-order summary row for the card: ordered and invoiced amounts, the company
 * currency text and a percentage value.
 */
using Nortavex.Controls.CompanySite;
using Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind;
using OblaTec.BW2Browser;

namespace Nortavex.Controls.Explorer.DesktopItemViews.Commerce
{
    public class MySalesOrdersItemInfo : DesktopBaseItemInfo
    {
        public decimal OrderValue { get; set; }

        public decimal Invoiced { get; set; }

        public string CompanyCurrency { get; set; }

        public decimal PersentagesValue { get; set; }
    }
}
