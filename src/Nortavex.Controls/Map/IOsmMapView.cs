namespace Nortavex.Controls.Map
{
    /// <summary>
    /// Init loads the model; Show then displays the map.
    /// </summary>
    public interface IOsmMapView
    {
        /// <summary>
        /// Показать карту
        /// </summary>
        void Show();

        /// <summary>
        /// Инициализация карты
        /// </summary>
        /// <param name="model">Модель</param>
        void Init(OsmMapModel model);
    }
}
