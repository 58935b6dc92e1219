// Stand-in for DevExpress.XtraGrid.ColumnGroupInterval (no registry serves DevExpress): how rows
// are grouped by a column's values.
namespace DevExpress.XtraGrid
{
    public enum ColumnGroupInterval
    {
        Default,
        Value,
    }
}
