// Stand-in for DevExpress.Data.ColumnSortOrder (no registry serves DevExpress): a column's sort
// direction.
namespace DevExpress.Data
{
    public enum ColumnSortOrder
    {
        None,
        Ascending,
        Descending,
    }
}
