/*
 * Serializable settings object holding the date-range filter a widget last had selected.
 */
using System;
using Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind;

namespace Nortavex.Controls.Explorer.DesktopItemViews.Organizer
{
    [Serializable]
    public class MyAppointmentsSettingsInfo
    {
        public DateRangeFilter SelectedRangeValue { get; set; }
    }
}
