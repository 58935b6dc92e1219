using System;

namespace Nortavex.Controls.Explorer.DesktopItemViews.Organizer
{
    /// <summary>
    /// Модель диапазона времени
    /// </summary>
    public class TimePeriodInfo
    {
        /// <summary>
        /// Дата начала
        /// </summary>
        public DateTime Start {get; set; }

        /// <summary>
        /// Длительность
        /// </summary>
        public TimeSpan Duration { get; set; }

        /// <summary>
        /// Дата окончания
        /// </summary>
        public DateTime End => Start + Duration;
    }
}
