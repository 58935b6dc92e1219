using System.Windows.Forms;
using Nortavex.Controls.ListOfItems.Card;

namespace Nortavex.Controls.Explorer.NotificationCenter
{
    /// <summary>
    /// A card view for notifications that adds edit mode, border color and select all to ICardView.
    /// </summary>
    internal interface INotificationCardView: ICardView
    {
        /// <summary>
        /// Возвращает признак того, что контрол уже был проинициализирован
        /// </summary>
        bool IsControlInitialized { get; }

        /// <summary>
        /// Возвращает или задает признак того, что контрол в режиме редактирования
        /// </summary>
        bool EditMode { get; set; }

        /// <summary>
        /// Установка цвета границ карточки
        /// </summary>
        /// <param name="value">Цвет границы карточки</param>
        void SetBorderColor(System.Drawing.Color value);

        /// <summary>
        /// Выделяет все записи
        /// </summary>
        void SelectAll();
    }
}
