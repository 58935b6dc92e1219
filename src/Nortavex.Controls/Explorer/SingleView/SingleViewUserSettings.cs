using System;
using System.Drawing;

namespace Nortavex.Controls.Explorer.SingleView
{
    /// <summary>
    ///  Настройки формы.
    /// </summary>
    [Serializable]
    public class SingleViewUserSettings
    {
        /// <summary>
        /// Размер формы.
        /// </summary>
        public Size FormSize { get; set; }

        /// <summary>
        /// Позиция на экране.
        /// </summary>
        public Point Position { get; set; }

        /// <summary>
        /// Название состояния формы.
        /// </summary>
        public string FormStateName { get; set; }
    }
}
