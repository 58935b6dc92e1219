/*
 * Four date ranges for a sales target widget, numbered 0 to 3.
 */
namespace Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind
{
    public enum SalesTagetDateRangeWidgetFilter
    {
        ThisMonth = 0,
        NextMonth = 1,
        YearToDate = 2,
        Year = 3
    }
}
