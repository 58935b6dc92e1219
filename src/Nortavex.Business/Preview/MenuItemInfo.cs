/*
 * Describes a menu entry through keys for its caption, picture and tooltip, a context-menu flag
 * and a visibility callback; the showing variant also carries an item GUID.
 */
using System;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls;

namespace Nortavex.Business.Preview
{
    public abstract class MenuItemInfo
    {
        public string Key { get; set; }

        public string CaptionKey { get; set; }

        public string PictureKey { get; set; }

        public string ToolTipKey { get; set; }

        public bool IsThereContextMenu { get; set; }

        public Func<bool, bool> IsVisibleFunc { get; set; }
    }

    public class ShowingMenuItemInfo : MenuItemInfo
    {
        public string ItemGuid { get; set; }
    }
}
