/*
 * Read-only text and image pair describing one menu item.
 */
using System.Drawing;

namespace Nortavex.Controls.Helpers
{
    internal interface IMenuItemInfo
    {
        string Text { get; }

        Image Image { get; }
    }
}
