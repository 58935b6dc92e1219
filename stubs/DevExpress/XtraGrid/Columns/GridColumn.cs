// Stand-in for DevExpress.XtraGrid.Columns.GridColumn (no registry serves DevExpress): a column of
// a view: the field it shows, caption, width, visibility and place, sort order, display format
// and the repository item that formats its values. A change shows in the view's grid.
using System.Drawing;
using DevExpress.Data;
using DevExpress.Utils;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraGrid.Views.Base;

namespace DevExpress.XtraGrid.Columns
{
    public class GridColumn
    {
        private bool visible;
        private int visibleIndex = -1;
        private int width = 75;
        private ColumnSortOrder sortOrder;
        private int sortIndex = -1;
        private string caption;

        public ColumnView View { get; internal set; }

        public string Name { get; set; }

        public string FieldName { get; set; }

        public string FieldNameSortGroup { get; set; }

        public string Caption
        {
            get => caption;
            set
            {
                caption = value;
                Changed();
            }
        }

        public bool Visible
        {
            get => visible;
            set
            {
                if (value && visibleIndex < 0)
                {
                    visibleIndex = View == null ? 0 : View.VisibleColumns.Count;
                }

                visible = value;
                Changed();
            }
        }

        /// <summary>The column's place among the visible columns; a negative index hides it.</summary>
        public int VisibleIndex
        {
            get => visible ? visibleIndex : -1;
            set
            {
                // The other columns keep their indexes here; DevExpress moves the other visible
                // columns along to make room.
                visibleIndex = value;
                visible = value >= 0;
                Changed();
            }
        }

        public int AbsoluteIndex { get; internal set; }

        public int Width
        {
            get => width;
            set
            {
                width = value;
                Changed();
            }
        }

        public int MinWidth { get; set; } = 20;

        public int MaxWidth { get; set; }

        public ColumnSortOrder SortOrder
        {
            get => sortOrder;
            set
            {
                SetSort(value, value == ColumnSortOrder.None ? -1 : sortIndex < 0 ? (View?.SortedColumns.Count ?? 0) : sortIndex);
                View?.RefreshData();
            }
        }

        public int SortIndex
        {
            get => sortOrder == ColumnSortOrder.None ? -1 : sortIndex;
            set
            {
                // Neither the view's rows nor the other sorted columns' indexes change here,
                // unlike DevExpress, which re-sorts.
                sortIndex = value;
                if (value < 0)
                {
                    sortOrder = ColumnSortOrder.None;
                }
                else if (sortOrder == ColumnSortOrder.None)
                {
                    sortOrder = ColumnSortOrder.Ascending;
                }
            }
        }

        public ColumnSortMode SortMode { get; set; }

        public ColumnGroupInterval GroupInterval { get; set; }

        public UnboundColumnType UnboundType { get; set; }

        public FormatInfo DisplayFormat { get; } = new FormatInfo();

        public RepositoryItem ColumnEdit { get; set; }

        public AppearanceObject AppearanceCell { get; } = new AppearanceObject();

        public AppearanceObject AppearanceHeader { get; } = new AppearanceObject();

        public OptionsColumn OptionsColumn { get; } = new OptionsColumn();

        public OptionsColumnFilter OptionsFilter { get; } = new OptionsColumnFilter();

        public GridColumnImageOptions ImageOptions { get; } = new GridColumnImageOptions();

        public override string ToString() => Caption ?? FieldName;

        internal void SetSort(ColumnSortOrder order, int index)
        {
            sortOrder = order;
            sortIndex = index;
        }

        private void Changed()
        {
            View?.OnColumnsChanged();
        }
    }
}
