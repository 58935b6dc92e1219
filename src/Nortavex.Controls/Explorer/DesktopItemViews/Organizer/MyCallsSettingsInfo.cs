using System;
using Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind;

namespace Nortavex.Controls.Explorer.DesktopItemViews.Organizer
{
    /// <summary>
    ///     Пользовательские настройки виджета "Мои звонки"
    /// </summary>
    [Serializable]
    public class MyCallsSettingsInfo
    {
        /// <summary>
        ///     Фильтр отображения элементов
        /// </summary>
        public DateRangeFilter SelectedRangeValue { get; set; }
    }
}
