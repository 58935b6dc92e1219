// Stand-in for DevExpress.XtraGrid.Menu.GridViewColumnMenu (no registry serves DevExpress): the
// context menu of a column header: sort ascending, sort descending, clear sorting.
using DevExpress.Data;
using DevExpress.Utils.Menu;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Localization;
using DevExpress.XtraGrid.Views.Grid;

namespace DevExpress.XtraGrid.Menu
{
    public class GridViewColumnMenu : GridViewMenu
    {
        public GridViewColumnMenu(GridView view, GridColumn column)
            : base(view)
        {
            Column = column;
            // Only the three sort entries exist here; the DevExpress header menu also offers
            // grouping and other entries.
            Add(GridStringId.MenuColumnSortAscending, "Sort Ascending", ColumnSortOrder.Ascending);
            Add(GridStringId.MenuColumnSortDescending, "Sort Descending", ColumnSortOrder.Descending);
            Add(GridStringId.MenuColumnClearSorting, "Clear Sorting", ColumnSortOrder.None);
        }

        public GridColumn Column { get; }

        private void Add(GridStringId id, string caption, ColumnSortOrder order)
        {
            Items.Add(new DXMenuItem(caption, (s, e) =>
            {
                View.ClearSorting();
                Column.SortOrder = order;
            }) { Tag = id });
        }
    }
}
