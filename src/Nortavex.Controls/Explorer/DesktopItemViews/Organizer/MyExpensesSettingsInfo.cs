/*
 * Serializable per-user settings for an expenses widget: the selected status filter and a saved
 * grid layout string.
 */
using Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind;

namespace Nortavex.Controls.Explorer.DesktopItemViews.Organizer
{
    [System.Serializable]
    public class MyExpensesSettingsInfo
    {
        public ExpensesWidgetFilter SelectedStatus { get; set; }
        public string GridLayout { get; set; }
    }
}
