/*
 * Repaints a toolbar only when its IgnoreRefresh flag is set, clearing the flag before
 * invalidating.
 */
using OblaTec.BW2Browser.Forms;

namespace Nortavex.Controls.Pivot.Helpers
{
    public static class ToolbarHelper
    {
        public static void InvalidateDisplay(Control toolBar)
        {
            if (!toolBar.IgnoreRefresh) return;
            toolBar.IgnoreRefresh = false;
            toolBar.InvalidateDisplay();

        }
    }
}
