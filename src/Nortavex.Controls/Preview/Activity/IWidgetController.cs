using System.Drawing;
using System.Threading.Tasks;
using System.Windows.Forms;
using OblaTec.BW2Browser;
using Nortavex.Controls.ListOfItems.Grid;

namespace Nortavex.Controls.Preview.Activity
{
    /// <summary>
    /// Widget controller; user settings are kept as one string.
    /// </summary>
    public interface IWidgetController
    {
        /// <summary>
        /// Перемещает фокус на выбранную запись
        /// </summary>
        /// <param name="interactive">Объект для взаимодействия с интерфейсом</param>
        /// <param name="item">Запись</param>
        Task ChangeFocusedItem(IInteractive interactive, object item);

        /// <summary>
        /// Возвращает вью таблицы с задачами
        /// </summary>
        /// <param name="backColor">Цвет фона таблицы</param>
        /// <returns>Вью таблицы с задачами</returns>
        IGridView GetGridView(Color backColor);

        /// <summary>
        /// Возвращает готовый компонент для предпросмотра
        /// </summary>
        /// <param name="backColor">Цвет фона компонента предпросмотра</param>
        /// <returns>Компонент предпросмотра</returns>
        Control GetPreviewControl(Color backColor);

        /// <summary>
        /// Сохранение пользовательской настройки
        /// </summary>
        /// <param name="userSettingsValue">Значение настроек</param>
        void SaveUserSettings(string userSettingsValue);

        /// <summary>
        /// Получить пользовательскую настройку
        /// </summary>
        string GetUserSettings();
    }
}
