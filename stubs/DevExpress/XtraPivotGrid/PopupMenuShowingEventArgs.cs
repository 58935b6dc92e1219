// Stand-in for DevExpress.XtraPivotGrid.PopupMenuShowingEventArgs (no registry serves DevExpress): the context menu about to be
// shown and the point clicked; handlers may change the menu's items.
using System;
using System.Drawing;
using DevExpress.Utils.Menu;

namespace DevExpress.XtraPivotGrid
{
    public class PopupMenuShowingEventArgs : EventArgs
    {
        public PopupMenuShowingEventArgs(DXPopupMenu menu, Point point)
        {
            Menu = menu;
            Point = point;
        }

        public DXPopupMenu Menu { get; }

        public Point Point { get; }
    }
}
