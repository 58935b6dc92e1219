using System.Collections.Generic;
using System.Drawing;

// ReSharper disable once CheckNamespace

namespace Nortavex.Controls.Explorer
{
    /// <summary>
    /// A group of main menu buttons; Key identifies the group, which is what the groupKey of
    /// AddCreateAction and RemoveCreateAction refers to.
    /// </summary>
    public class MainMenuActionGroupInfo : CaptionInfo, IMainMenuAction
    {
        /// <summary>
        /// Код группы кнопок
        /// </summary>
        public string Key { get; set; }
        
        /// <summary>
        /// Состав кнопок
        /// </summary>
        public ICollection<MainMenuActionItemInfo> Items { get; set; }

        /// <summary>
        /// Активное изображение
        /// </summary>
        public Image ActiveImage { get; set; }
    }
}
