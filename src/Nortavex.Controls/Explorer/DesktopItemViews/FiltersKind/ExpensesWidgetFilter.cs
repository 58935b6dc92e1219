/*
 * Three expense states, Open 0 through Closed 2, used as a widget filter.
 */
namespace Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind
{
    public enum ExpensesWidgetFilter
    {
        Open = 0,

        Submitted = 1,

        Closed = 2
    }
}
