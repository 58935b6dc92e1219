using System.Drawing;

namespace Nortavex.Controls.Explorer
{
    /// <summary>
    /// Explorer action interface for main menu action
    /// </summary>
    public interface IMainMenuAction
    {
        /// <summary>
        /// Gets the text.
        /// </summary>
        string Text { get; }

        /// <summary>
        /// Gets the image.
        /// </summary>
        Image Image { get; }
    }
}
