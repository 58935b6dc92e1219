namespace Nortavex.Controls.Explorer
{
    /// <summary>
    /// Сведения об настройках пользователя для рабочего стола.
    /// </summary>
    public class WidgetsDeskUserSettingsInfo
    {
        /// <summary>
        /// Сериализованные данные виджетов.
        /// </summary>
        public string DockLayout { get; set; }
    }
}
