// Stand-in for DevExpress.XtraPivotGrid.PivotCustomDrawCellEventArgs (no registry serves DevExpress): lets a handler set the
// appearance of a data cell.
using DevExpress.Utils;

namespace DevExpress.XtraPivotGrid
{
    public class PivotCustomDrawCellEventArgs : PivotCellEventArgs
    {
        internal PivotCustomDrawCellEventArgs(PivotCellEventArgs cell, bool selected, AppearanceObject appearance)
            : base(cell)
        {
            Selected = selected;
            Appearance = appearance;
        }

        public bool Selected { get; }

        public AppearanceObject Appearance { get; }
    }
}
