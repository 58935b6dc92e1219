/*
 * Four period choices for an opportunity filter, implicitly numbered 0 to 3.
 */
namespace Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind
{
    public enum MyOpportunityPeriodFilter
    {
        ThisWeek,
        NextWeek,
        NextMonth,
        Later,
    }
}
