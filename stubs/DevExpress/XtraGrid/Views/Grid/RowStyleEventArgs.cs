// Stand-in for DevExpress.XtraGrid.Views.Grid.RowStyleEventArgs (no registry serves DevExpress):
// the colours a row is about to be painted with; a handler may change them.
using System;
using DevExpress.Utils;

namespace DevExpress.XtraGrid.Views.Grid
{
    public class RowStyleEventArgs : EventArgs
    {
        public RowStyleEventArgs(int rowHandle, AppearanceObject appearance, DevExpress.XtraGrid.Views.Grid.ViewInfo.GridRowCellState state)
        {
            RowHandle = rowHandle;
            Appearance = appearance;
            State = state;
        }

        public DevExpress.XtraGrid.Views.Grid.ViewInfo.GridRowCellState State { get; }

        public int RowHandle { get; }

        public AppearanceObject Appearance { get; }

        public bool HighPriority { get; set; }
    }

    public delegate void RowStyleEventHandler(object sender, RowStyleEventArgs e);
}
