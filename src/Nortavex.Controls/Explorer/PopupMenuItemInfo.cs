using System;
using Nortavex.Controls;
using Nortavex.Controls.Explorer;
using OblaTec.BW2Browser;
using System.Threading.Tasks;

namespace Nortavex.Controls.Explorer
{
    /// <summary>
    /// Сведения о элементе всплывающего меню.
    /// </summary>
    public class PopupMenuItemInfo
    {
        /// <summary>
        /// Ключ действия.
        /// </summary>
        public string Key { get; set; }

        /// <summary>
        /// Ключ перевода.
        /// </summary>
        public string TranslationKey { get; set; }

        /// <summary>
        /// Название изображения.
        /// </summary>
        public string ImageName { get; set; }

        /// <summary>
        /// Выполняемое действие.
        /// </summary>
        public Func<IInteractive, Task> Action { get; set; }
    }
}
