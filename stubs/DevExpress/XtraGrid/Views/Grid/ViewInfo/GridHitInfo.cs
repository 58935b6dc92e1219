// Stand-in for DevExpress.XtraGrid.Views.Grid.ViewInfo.GridHitInfo (no registry serves
// DevExpress): what of a table view lies under a point.
using DevExpress.XtraGrid.Columns;

namespace DevExpress.XtraGrid.Views.Grid.ViewInfo
{
    public class GridHitInfo
    {
        public GridHitTest HitTest { get; set; }

        public GridColumn Column { get; set; }

        public int RowHandle { get; set; } = int.MinValue;
    }
}
