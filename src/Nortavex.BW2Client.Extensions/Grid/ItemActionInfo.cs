/*
 * Holds one grid item action: its caption, picture key, whether it opens as a popup menu, the
 * callback run on invoke and an optional callback for refreshing the menu item.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;
using System;

namespace Nortavex.BW2Client.Extensions.Grid
{
    public class ItemActionInfo
    {
        /// <summary>
        /// refreshAction defaults to null, so callers can leave it out; invokeAction is stored as
        /// given, with no null check.
        /// </summary>
        public ItemActionInfo(string caption, string pictureKey, bool isPopupMenu, Action<IInteractive, MenuItem> invokeAction, Action<IInteractive, MenuItem> refreshAction = null)
        {
            Caption = caption;
            PictureKey = pictureKey;
            IsPopupMenu = isPopupMenu;
            InvokeAction = invokeAction;
            RefreshAction = refreshAction;
        }

        public string Caption { get; }
        public string PictureKey { get; }
        public bool IsPopupMenu { get; }
        public Action<IInteractive, MenuItem> InvokeAction { get; }
        public Action<IInteractive, MenuItem> RefreshAction { get; }
    }
}
