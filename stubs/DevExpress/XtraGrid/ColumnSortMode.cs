// Stand-in for DevExpress.XtraGrid.ColumnSortMode (no registry serves DevExpress): whether a column
// sorts by its values or by the text shown.
namespace DevExpress.XtraGrid
{
    public enum ColumnSortMode
    {
        Default,
        DisplayText,
    }
}
