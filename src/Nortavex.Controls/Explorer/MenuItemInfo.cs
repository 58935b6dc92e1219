/*
 * Caption data for a menu item plus the asynchronous action it runs.
 */
using OblaTec.BW2Browser;
using System;
using System.Threading.Tasks;

namespace Nortavex.Controls.Explorer
{
    public class MenuItemInfo : CaptionInfo
    {
        public Func<IInteractive, Task> Action { get; set; }
    }
}
