// Stand-in for DevExpress.XtraGrid.Views.Grid.PopupMenuShowingEventArgs (no registry serves
// DevExpress): the context menu about to open over a view and where the mouse is; a handler may
// change the menu or set Allow to false.
using System;
using DevExpress.XtraGrid.Menu;
using DevExpress.XtraGrid.Views.Grid.ViewInfo;

namespace DevExpress.XtraGrid.Views.Grid
{
    public class PopupMenuShowingEventArgs : EventArgs
    {
        public PopupMenuShowingEventArgs(GridViewMenu menu, GridHitInfo hitInfo)
        {
            Menu = menu;
            HitInfo = hitInfo;
        }

        public GridViewMenu Menu { get; }

        public GridHitInfo HitInfo { get; }

        public bool Allow { get; set; } = true;
    }

    public delegate void PopupMenuShowingEventHandler(object sender, PopupMenuShowingEventArgs e);
}
