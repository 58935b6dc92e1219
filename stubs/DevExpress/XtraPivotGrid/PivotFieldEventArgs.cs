// Stand-in for DevExpress.XtraPivotGrid.PivotFieldEventArgs (no registry serves DevExpress): names the field an event is about.
using System;

namespace DevExpress.XtraPivotGrid
{
    public class PivotFieldEventArgs : EventArgs
    {
        public PivotFieldEventArgs(PivotGridField field)
        {
            Field = field;
        }

        public PivotGridField Field { get; }
    }
}
