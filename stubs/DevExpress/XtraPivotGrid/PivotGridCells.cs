// Stand-in for DevExpress.XtraPivotGrid.PivotGridCells (no registry serves DevExpress): access to the data cells, the focused cell and
// the selection (in cell coordinates; Bottom and Right exclusive; empty when at most one cell is
// selected).
using System.Drawing;

namespace DevExpress.XtraPivotGrid
{
    public class PivotGridCells
    {
        private readonly PivotGridControl _owner;

        internal PivotGridCells(PivotGridControl owner)
        {
            _owner = owner;
        }

        public int ColumnCount => _owner.Result.ColumnCount;

        public int RowCount => _owner.Result.RowCount;

        public Rectangle Selection => _owner.GetSelection();

        public Point FocusedCell => _owner.GetFocusedCell();

        public PivotCellEventArgs GetCellInfo(int columnIndex, int rowIndex)
        {
            var result = _owner.Result;
            if (columnIndex < 0 || rowIndex < 0 || columnIndex >= result.ColumnCount || rowIndex >= result.RowCount)
            {
                return null;
            }

            return new PivotCellEventArgs(result, columnIndex, rowIndex);
        }

        public PivotCellEventArgs GetFocusedCellInfo()
        {
            var focused = FocusedCell;
            return GetCellInfo(focused.X, focused.Y);
        }
    }
}
