/*
 * Date ranges for open sales quotes; All takes 0, so Today is 1 here rather than 0 as in
 * DateRangeFilter.
 */
namespace Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind
{
    public enum OpenSalesQuotesDateRangeFilter
    {
        All = 0,

        Today = 1,

        ThisWeek = 2,

        NextWeek = 3,

        LaterNextWeek = 4
    }
}
