namespace Nortavex.Controls.Explorer
{
    /// <summary>
    /// Interface for object supporting saving settings for widget
    /// </summary>
    public interface ISaveSettings
    {
        /// <summary>
        /// Saves the widget settings.
        /// </summary>
        void SaveWidgetSettings();
    }
}
