using System;
using System.Collections.Generic;

namespace Nortavex.Controls.Explorer
{
    /// <summary>
    /// Список папок.
    /// </summary>
    public class NavigationItemFolderList : List<NavigationItemFolderInfo>
    {
        /// <summary>
        /// Создает пустой список папок.
        /// </summary>
        public NavigationItemFolderList() : base()
        {
        }

        /// <summary>
        /// Создает копию списка папок.
        /// </summary>
        /// <param name="collection">Исходный список.</param>
        public NavigationItemFolderList(IEnumerable<NavigationItemFolderInfo> collection) : base(collection)
        {
        }

        /// <summary>
        /// While a handler is attached, ChangeText routes the change through it instead of writing
        /// the text directly.
        /// </summary>
        internal event Action<NavigationItemFolderInfo, string> OnChangeText;

        /// <summary>
        /// Меняет текст папки.
        /// </summary>
        /// <param name="item">Папка для изменения текст.</param>
        /// <param name="text">Новый текст.</param>
        public void ChangeText(NavigationItemFolderInfo item, string text)
        {
            // Without a subscriber the text is written straight to the folder; with one, the
            // handler alone is responsible for applying it.
            if (OnChangeText == null)
            {
                item.Text = text;
            }
            else
            {
                OnChangeText(item, text);
            }
        }
    }
}
