// Stand-in for DevExpress.XtraTreeList.Columns.TreeListColumn (no registry serves DevExpress): a
// column of a TreeList; the first visible one gives the nodes' text.
using DevExpress.XtraTreeList.Data;
using DevExpress.Utils;
using DevExpress.XtraEditors.Repository;

namespace DevExpress.XtraTreeList.Columns
{
    public class TreeListColumn
    {
        private bool visible;
        private int visibleIndex = -1;

        public TreeList TreeList { get; internal set; }

        public string Name { get; set; }

        public string FieldName { get; set; }

        public string FieldNameSort { get; set; }

        public string Caption { get; set; }

        public int AbsoluteIndex { get; internal set; }

        public int Width { get; set; } = 75;

        public int MinWidth { get; set; } = 20;

        public int MaxWidth { get; set; }

        public bool Visible
        {
            get => visible;
            set
            {
                if (value && visibleIndex < 0)
                {
                    visibleIndex = TreeList == null ? 0 : TreeList.Columns.VisibleColumns.Count;
                }

                visible = value;
                TreeList?.OnColumnsChanged();
            }
        }

        public int VisibleIndex
        {
            get => visible ? visibleIndex : -1;
            set
            {
                // The index is stored as given and other columns are not shifted, so two columns
                // can share an index; VisibleColumns then keeps their collection order because
                // OrderBy is stable. DevExpress moves the other columns aside instead.
                visibleIndex = value;
                visible = value >= 0;
                TreeList?.OnColumnsChanged();
            }
        }

        public UnboundColumnType UnboundType { get; set; }

        public DevExpress.XtraGrid.ColumnSortMode SortMode { get; set; }

        public FormatInfo Format { get; } = new FormatInfo();

        public FormatInfo DisplayFormat => Format;

        public RepositoryItem ColumnEdit { get; set; }

        public AppearanceObject AppearanceCell { get; } = new AppearanceObject();

        public TreeListOptionsColumn OptionsColumn { get; } = new TreeListOptionsColumn();

        public TreeListColumnImageOptions ImageOptions { get; } = new TreeListColumnImageOptions();
    }

    public class TreeListOptionsColumn
    {
        public bool AllowEdit { get; set; } = true;

        public bool ReadOnly { get; set; }

        public bool AllowSort { get; set; } = true;

        public bool FixedWidth { get; set; }

        /// <summary>Kept only: the stand-in's column headers can't be dragged.</summary>
        public bool AllowMove { get; set; } = true;
    }

    public class TreeListColumnImageOptions
    {
        public System.Drawing.Image Image { get; set; }
    }
}
