using System;
using System.Threading.Tasks;
using OblaTec.BW2Browser;

namespace Nortavex.Controls.Explorer
{
    /// <summary>
    /// A single main menu button; Key is the code RemoveCreateAction uses to find it.
    /// </summary>
    public class MainMenuActionItemInfo : CaptionInfo, IMainMenuAction
    {
        /// <summary>
        /// Уникальное имя кнопки
        /// </summary>
        public string Key { get; set; }

        /// <summary>
        /// Действие при нажатии на кнопку
        /// </summary>
        public Func<IInteractive, Task> Action { get; set; }

        /// <summary>
        /// Счетчик
        /// </summary>
        public int? BadgeCount { get; set; }
    }
}
