using OblaTec.BW2Browser;
using System;
using System.Threading.Tasks;

namespace Nortavex.Controls.Explorer
{
    /// <summary>
    /// Сведения о действии в группе для элемента ответственности.
    /// </summary>
    public class NavigationItemActionInfo : CaptionInfo
    {
        /// <summary>
        /// Присутствует ли разделитель перед этим действием.
        /// </summary>
        public bool HasSeparator { get; set; }

        /// <summary>
        /// Действие.
        /// </summary>
        public Func<IInteractive, Task> Action { get; set; }
    }
}
