using System.Collections.Generic;
using Nortavex.BW2Client.Extensions.MenuActions;

namespace Nortavex.Controls.MenuActions.MenuItem
{
    /// <summary>
    /// Процессор для обработки меню
    /// </summary>
    public interface IMenuProcessor
    {
        /// <summary>
        /// Выполняет постороцессорную обработку страниц меню
        /// </summary>
        /// <param name="menuActionsPages">Страницы меню</param>
        void MenuPagesPostProcessing(ICollection<MenuActionsPageInfo> menuActionsPages);
    }
}
