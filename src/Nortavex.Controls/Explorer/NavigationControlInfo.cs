using OblaTec.BW2Browser;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Threading.Tasks;

namespace Nortavex.Controls.Explorer
{
    /// <summary>
    /// Сведения об элементе управления навигацией по элементам.
    /// </summary>
    public class NavigationControlInfo
    {
        /// <summary>
        /// Set by Init; stays null until the folders control is attached, so GetFoldersItemControl
        /// can return null.
        /// </summary>
        private ItemFoldersControl itemFoldersControl;
        /// <summary>
        /// Raised by FoldersDataChanged; with no subscribers the call does nothing.
        /// </summary>
        internal event Action OnFoldersDataChanged;

        /// <summary>
        /// Информация о надписи полного свертывании списка папок.
        /// </summary>
        public CaptionInfo FullCollapseFoldersInfo { get; set; }

        /// <summary>
        /// Информация о надписи полного развертывании списка папок.
        /// </summary>
        public CaptionInfo FullExpandFoldersInfo { get; set; }

        /// <summary>
        /// Информация о надписи свертывании выделенной папки.
        /// </summary>
        public CaptionInfo CollapseFolderInfo { get; set; }

        /// <summary>
        /// Информация о надписи развертывании выделенной папки.
        /// </summary>
        public CaptionInfo ExpandFolderInfo { get; set; }

        /// <summary>
        /// Базовый цвет для иконок в навигации.
        /// </summary>
        public Color BaseColor { get; set; }

        /// <summary>
        /// Обработчик смены активной группы.
        /// </summary>
        public Action<NavigationGroupInfo> ActiveGroupChangeAction { get; set; }

        /// <summary>
        /// Получить активный элемент для показа.
        /// </summary>
        public Func<IInteractive, NavigationGroupInfo, Task<NavigationItemInfo>> GetActiveItemForShowFunc { get; set; }

        /// <summary>
        /// Получить представление для просмотра для показа.
        /// </summary>
        public Func<IInteractive, NavigationItemInfo, NavigationControlInfo, Task<INavigationItemView>> GetViewForShowFunc { get; set; }

        /// <summary>
        /// Получить список действий для элемента навигации.
        /// </summary>
        public Func<IInteractive, NavigationItemInfo, ICollection<NavigationItemActionInfo>> GetNavigationItemActionsFunc { get; set; }

        /// <summary>
        /// Метод подготовки отоброжения фильтра в папках.
        /// </summary>
        public Func<IInteractive, NavigationItemFolderInfo, Task> SetFolderViewForShowAction { get; set; }

        /// <summary>
        /// Метод применения фильтра к списку.
        /// </summary>
        public Func<IInteractive, long, IEnumerable<Nortavex.ObjectModel.ItemUniqueId>, Task> SetFolderAction { get; set; }

        /// <summary>
        /// Список пунктов меню для папки навигации.
        /// </summary>
        public Func<IInteractive, NavigationItemFolderInfo, IEnumerable<INavigationItemFolderMenuItem>> GetNavigationItemFolderMenuItemsFunc { get; set; }

        /// <summary>
        /// Инициализация элементов навигации.
        /// </summary>
        public Action<IInteractive, IEnumerable<NavigationItemInfo>, IEnumerable<NavigationItemInfo>> InitNavigationItemsAction { get; set; }

        /// <summary>
        /// Получить список папок с элементами навигации.
        /// </summary>
        public Func<IInteractive, NavigationItemInfo, Task<NavigationItemFolderList>> GetItemFoldersFunc { get; set; }

        /// <summary>
        /// Метод, сообщающий какую позицию панели открывать для элемента навигации.
        /// </summary>
        public Func<IInteractive, NavigationItemInfo, int?> LoadFolderSplitterPositionFunc { get; set; }

        /// <summary>
        /// Метод сохранения позиции панели открывать для элемента навигации.
        /// </summary>
        public Action<IInteractive, NavigationItemInfo, int?> SaveFolderSplitterPositionAction { get; set; }

        /// <summary>
        /// Метод подгрузки ширины навигации из настроек пользователя.
        /// </summary>
        public Func<IInteractive, int?> LoadNavigationWidthFunc { get; set; }

        /// <summary>
        /// Метод сохранения ширины навигации в настроек пользователя.
        /// </summary>
        public Action<IInteractive, int?> SaveNavigationWidthAction { get; set; }

        /// <summary>
        /// Attaches the folders control this info hands out through GetFoldersItemControl; a later
        /// call replaces the earlier one.
        /// </summary>
        internal void Init(ItemFoldersControl itemFoldersControl)
        {
            this.itemFoldersControl = itemFoldersControl;
        }

        internal ItemFoldersControl GetFoldersItemControl()
        {
            return this.itemFoldersControl;
        }

        /// <summary>
        /// Lets callers notify subscribers that folder data changed without exposing the event
        /// itself.
        /// </summary>
        internal void FoldersDataChanged()
        {
            OnFoldersDataChanged?.Invoke();
        }
    }
}
