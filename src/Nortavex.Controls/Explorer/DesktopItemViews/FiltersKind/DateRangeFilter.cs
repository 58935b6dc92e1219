/*
 * Four date ranges, numbered 0 to 3, for filtering desktop item views.
 */
namespace Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind
{
    public enum DateRangeFilter
    {
        Today = 0,

        ThisWeek = 1,

        NextWeek = 2,

        LaterNextWeek = 3
    }
}
