using System;
using OblaTec.BW2Browser;
using Nortavex.ObjectModel;

namespace Nortavex.Controls.Explorer.SingleView
{
    /// <summary>
    /// Callbacks and look for a SingleForm.
    /// </summary>
    public class SingleViewInfo
    {
        /// <summary>
        /// Иконка формы.
        /// </summary>
        public System.Drawing.Icon FormIcon { get; set; }

        /// <summary>
        /// Заголовок формы.
        /// </summary>
        public string FormCaption { get; set; }

        /// <summary>
        /// Возможность закрыть форму.
        /// </summary>
        public Func<IInteractive, bool> ViewClosingFunc { get; set; }

        /// <summary>
        /// Получить представление просмотра.
        /// </summary>
        public Func<IInteractive, System.Threading.Tasks.Task<INavigationItemView>> GetItemViewFunc;

        /// <summary>
        /// Сохранение настроек пользователя.
        /// </summary>
        public Func<IInteractive, SingleViewUserSettings, System.Threading.Tasks.Task> SaveFormSettingsFunc;

        /// <summary>
        /// Загрузка настроек пользователя.
        /// </summary>
        public Func<IInteractive, SingleViewUserSettings> LoadFormSettingsFunc;
    }
}
