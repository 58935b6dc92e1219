using System.Drawing;

namespace Nortavex.Controls.Explorer
{
    /// <summary>
    /// Interface for additional custom menu item in item's folder menu
    /// </summary>
    public interface INavigationItemFolderMenuItem
    {
        /// <summary>
        /// Menu item text.
        /// </summary>
        string Text { get; }

        /// <summary>
        /// Menu item image.
        /// </summary>
        Image Image { get; }

        /// <summary>
        /// true if current menu item begin group.
        /// </summary>
        bool HasSeparator { get; }
    }
}
