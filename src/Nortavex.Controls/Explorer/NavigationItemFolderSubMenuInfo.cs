using System.Collections.Generic;

namespace Nortavex.Controls.Explorer
{
    /// <summary>
    /// Сведения о подменю пункта меню для элемента управления папок навигации.
    /// </summary>
    public class NavigationItemFolderSubMenuInfo : CaptionInfo, INavigationItemFolderMenuItem
    {
        /// <summary>
        /// Имеется ли разделитель для подменю.
        /// </summary>
        public bool HasSeparator { get; set; }

        /// <summary>
        /// Действия для подменю.
        /// </summary>
        public ICollection<INavigationItemFolderMenuItem> MenuItems { get; set; }
    }
}
