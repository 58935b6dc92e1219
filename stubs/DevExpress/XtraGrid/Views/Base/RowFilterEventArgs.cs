// Stand-in for DevExpress.XtraGrid.Views.Base.RowFilterEventArgs (no registry serves DevExpress):
// a row about to be shown or hidden by the filter; a handler that sets Handled decides Visible.
using System;

namespace DevExpress.XtraGrid.Views.Base
{
    public class RowFilterEventArgs : EventArgs
    {
        public RowFilterEventArgs(bool visible)
        {
            Visible = visible;
        }

        public bool Visible { get; set; }

        public bool Handled { get; set; }
    }

    public delegate void RowFilterEventHandler(object sender, RowFilterEventArgs e);
}
