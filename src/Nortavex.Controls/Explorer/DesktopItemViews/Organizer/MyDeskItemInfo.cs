/*
 * Desktop item entry carrying a subject text and a start time.
 */
using System;

namespace Nortavex.Controls.Explorer.DesktopItemViews.Organizer
{
    public class MyDeskItemInfo : DesktopBaseItemInfo
    {
        public String Subject { get; set; }
        public DateTime Start { get; set; }
    }
}
