using System;
using Nortavex.Controls;
using Nortavex.Controls.Explorer;
using OblaTec.BW2Browser;
using System.Threading.Tasks;

namespace Nortavex.Controls.Explorer
{
    /// <summary>
    /// Сведения о элементе строки состояния.
    /// </summary>
    public class StatusBarItemInfo : CaptionInfo
    {
        /// <summary>
        /// Подсказка.
        /// </summary>
        public string Hint { get; set; }

        /// <summary>
        /// Процент прогресса.
        /// </summary>
        public double? ProgressPercent { get; set; }

        /// <summary>
        /// Действия при клике.
        /// </summary>
        public Func<IInteractive, Task> ClickAction { get; set; }
    }
}
