// Stand-in for DevExpress.XtraGrid.Views.Grid.ViewInfo.GridViewInfo (no registry serves
// DevExpress): the rows of a table view that are on screen.
using System.Collections.Generic;

namespace DevExpress.XtraGrid.Views.Grid.ViewInfo
{
    public class GridViewInfo
    {
        public List<GridRowInfo> RowsInfo { get; } = new List<GridRowInfo>();
    }

    public class GridRowInfo
    {
        public GridRowInfo(int rowHandle)
        {
            RowHandle = rowHandle;
        }

        public int RowHandle { get; }
    }
}
