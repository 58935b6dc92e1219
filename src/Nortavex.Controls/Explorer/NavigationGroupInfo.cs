using System.Collections.Generic;
using Nortavex.Controls;
using Nortavex.Controls.Explorer;

namespace Nortavex.Controls.Explorer
{
    /// <summary>
    /// Группа элементов ответственности.
    /// </summary>
    public class NavigationGroupInfo : MainMenuEntity
    {
        /// <summary>
        /// URI объект родителя.
        /// </summary>
        public string ParentURI { get; set; }

        /// <summary>
        /// Изображение для элемента интерфейса.
        /// </summary>
        public System.Drawing.Image SmallImage { get; set; }

        /// <summary>
        /// Элементы группы.
        /// </summary>
        public ICollection<NavigationItemInfo> Items { get; set; }
    }
}
