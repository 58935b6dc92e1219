// Stand-in for DevExpress.XtraTreeList.Data.UnboundColumnType (no registry serves DevExpress):
// Bound for a tree list column that shows a field of the rows, else the type of the values its
// handlers supply.
namespace DevExpress.XtraTreeList.Data
{
    public enum UnboundColumnType
    {
        Bound,
        Object,
        String,
    }
}
