/*
 * Holds a caption's text and image as a menu item description.
 */
using Nortavex.Controls.Helpers;
using System.Drawing;

namespace Nortavex.Controls.Explorer
{
    public class CaptionInfo: IMenuItemInfo
    {
        public string Text { get; set; }

        public Image Image { get; set; }
    }
}
