/*
 * Serializable widget settings: a saved grid layout string and the selected filter id.
 */
using System;

namespace Nortavex.Controls.Explorer.DesktopItemViews.ServiceManagement
{
    [Serializable]
    public class MyServiceOrdersSettingsInfo
    {
        public string GridLayout { get; set; }
        public long SelectedFilterId { get; set; }
    }
}
