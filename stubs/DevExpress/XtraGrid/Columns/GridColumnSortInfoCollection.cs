// Stand-in for DevExpress.XtraGrid.Columns.GridColumnSortInfoCollection (no registry serves
// DevExpress): the sorted columns of a view, in sort order; adding a sort info sorts the view by
// that column after those already sorted.
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using DevExpress.Data;
using DevExpress.XtraGrid.Views.Base;

namespace DevExpress.XtraGrid.Columns
{
    public class GridColumnSortInfoCollection : IEnumerable<GridColumnSortInfo>
    {
        private readonly ColumnView view;

        internal GridColumnSortInfoCollection(ColumnView view)
        {
            this.view = view;
        }

        public int Count => view.SortedColumns.Count;

        public GridColumnSortInfo this[int index] => this.ElementAt(index);

        public void Add(GridColumnSortInfo info)
        {
            info.Column.SetSort(info.SortOrder, Count);
            view.RefreshData();
        }

        public void AddRange(GridColumnSortInfo[] infos)
        {
            foreach (var info in infos)
            {
                info.Column.SetSort(info.SortOrder, Count);
            }

            view.RefreshData();
        }

        public void Clear()
        {
            view.ClearSorting();
            view.RefreshData();
        }

        /// <summary>
        /// Each enumeration builds new GridColumnSortInfo objects from the columns' current sort
        /// state, so one entry read twice gives two objects, while the DevExpress collection keeps
        /// the entries added to it.
        /// </summary>
        public IEnumerator<GridColumnSortInfo> GetEnumerator() => view.SortedColumns.Select(c => new GridColumnSortInfo(c, c.SortOrder)).ToList().GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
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
