using OblaTec.BW2Browser;
using System;
using System.Drawing;
using System.Threading.Tasks;

namespace Nortavex.Controls.Helpers
{
    /// <summary>
    /// It holds the item's action info.
    /// </summary>
    /// <typeparam name="TItem">The type of the item.</typeparam>
    public class ItemActionInfo<TItem>
    {
        /// <summary>
        /// Gets or sets the text that will be shown.
        /// </summary>
        /// <value>
        /// The text that will be shown.
        /// </value>
        public string Text { get; set; }
        /// <summary>
        /// Gets or sets the image that will be shown.
        /// </summary>
        /// <value>
        /// The image that will be shown.
        /// </value>
        public Image Image { get; set; }
        /// <summary>
        /// Gets or sets the action that will be executed.
        /// </summary>
        /// <value>
        /// The action that will be executed.
        /// </value>
        public Func<IInteractive, TItem, Task> Action { get; set; }
    }
}
