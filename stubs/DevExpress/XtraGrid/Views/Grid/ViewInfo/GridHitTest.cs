// Stand-in for DevExpress.XtraGrid.Views.Grid.ViewInfo.GridHitTest (no registry serves
// DevExpress): the kinds of places in a table view.
namespace DevExpress.XtraGrid.Views.Grid.ViewInfo
{
    public enum GridHitTest
    {
        None,
        Column,
        ColumnFilterButton,
        RowCell,
        EmptyRow,
    }
}
