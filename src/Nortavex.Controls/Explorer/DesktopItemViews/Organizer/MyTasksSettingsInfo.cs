using Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind;

namespace Nortavex.Controls.Explorer.DesktopItemViews.Organizer
{
    /// <summary>
    ///     Пользовательские настройки виджета "Мои задачи"
    /// </summary>
    [System.Serializable]
    public class MyTasksSettingsInfo
    {
        /// <summary>
        ///     Фильтр отображения элементов
        /// </summary>
        public DateRangeFilter SelectedRangeValue { get; set; }
    }
}
