using System;
using System.Collections.Generic;
using System.Drawing;
using System.Threading.Tasks;
using OblaTec.BW2Browser;
using Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind;

namespace Nortavex.Controls.Explorer.DesktopItemViews.Organizer
{
    /// <summary>
    ///     Модель отображения виджета "Мои встречи"
    /// </summary>
    public class MyAppointmentsViewInfo : DesktopItemViewInfo
    {
        /// <summary>
        ///     Конструктор
        /// </summary>
        public MyAppointmentsViewInfo()
        {
        }

        /// <summary>
        ///     Конструктор
        /// </summary>
        /// <param name="desktopItem">Интерфейс для доступа к визуальному представлению виджета</param>
        /// <param name="navigationItem">Информация о странице, к которой принадлежит виджет</param>
        public MyAppointmentsViewInfo(IDesktopItem desktopItem, NavigationItemInfo navigationItem) : base(desktopItem,
            navigationItem)
        {
        }

        /// <summary>
        ///     Заголовок для столбца "Тема"
        /// </summary>
        public string SubjectCaption { get; set; }

        /// <summary>
        ///     Заголовок для столбца "Дата начала"
        /// </summary>
        public string StartCaption { get; set; }

        /// <summary>
        ///     Заголовок для столбца "Дата окончания"
        /// </summary>
        public string EndCaption { get; set; }

        /// <summary>
        ///     Заголовок для кнопки "Создать встречу"
        /// </summary>
        public CaptionInfo CreateCallCaption { get; set; }

        /// <summary>
        ///     Действие при нажатии кнопки "Создать встречу"
        /// </summary>
        public Func<IInteractive, Task> CreateCallAction { get; set; }

        /// <summary>
        ///     Варианты фильтрации элементов по дате
        /// </summary>
        public IDictionary<DateRangeFilter, CaptionInfo> FilterCaptions { get; set; }

        /// <summary>
        ///     Действие, возвращающее коллекцию встреч
        /// </summary>
        public Func<IInteractive, DateRangeFilter, Task<ICollection<MyAppointmentsItemInfo>>> GetItemsFunc { get; set; }

        /// <summary>
        ///     Действия над элементом в виде словаря {Отображение, Действие}
        /// </summary>
        public IDictionary<CaptionInfo, Func<IInteractive, MyAppointmentsItemInfo, Task>> ItemActions { get; set; }

        /// <summary>
        ///     Действие при двойном нажатии на встречу
        /// </summary>
        public Func<IInteractive, MyAppointmentsItemInfo, Task> OpenItemAction { get; set; }

        /// <summary>
        /// Иконка фильтра
        /// </summary>
        public Image FilterIcon { get; set; }

        /// <summary>
        /// Иконка кнопки "Контекстные действия"
        /// </summary>
        public Image ContextButtonImage { get; set; }

        /// <summary>
        /// Идентификатор типа бизнес-объекта "Событие в повседневности"
        /// </summary>
        public long AbsenceBOID { get; set; }

        /// <summary>
        /// Текст кнопки напоминания события
        /// </summary>
        public string RemindActionText { get; set; }

        /// <summary>
        /// Действие, сохраняющее настройки виджета
        /// </summary>
        public System.Action<MyAppointmentsSettingsInfo> SaveWidgetSettingsAction { get; set; }

        /// <summary>
        /// Действие, возвращающее настройки виджета
        /// </summary>
        public System.Func<MyAppointmentsSettingsInfo> GetWidgetSettingsFunc { get; set; }
    }
}
