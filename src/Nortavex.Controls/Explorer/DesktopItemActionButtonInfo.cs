using System;

namespace Nortavex.Controls.Explorer
{
    /// <summary>
    /// A button in a desktop widget's tool bar; Action runs on click with the button as sender.
    /// </summary>
    public class DesktopItemActionButtonInfo : DesktopItemActionInfo
    {
        public Action<object, EventArgs> Action { get; set; }
    }
}
