// Stand-in for DevExpress.XtraGrid.Columns.GridColumnSortInfoCollection (no registry serves
// DevExpress): the sorted columns of a view, in sort order.
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using DevExpress.Data;

namespace DevExpress.XtraGrid.Columns
{
    public class GridColumnSortInfoCollection : ReadOnlyCollection<GridColumnSortInfo>
    {
        internal GridColumnSortInfoCollection(IEnumerable<GridColumn> sortedColumns)
            : base(sortedColumns.Select(c => new GridColumnSortInfo(c, c.SortOrder)).ToList())
        {
        }
    }

    public class GridColumnSortInfo
    {
        public GridColumnSortInfo(GridColumn column, ColumnSortOrder sortOrder)
        {
            Column = column;
            SortOrder = sortOrder;
        }

        public GridColumn Column { get; }

        public ColumnSortOrder SortOrder { get; }
    }
}
