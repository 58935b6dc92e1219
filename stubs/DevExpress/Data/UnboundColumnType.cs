// Stand-in for DevExpress.Data.UnboundColumnType (no registry serves DevExpress): Bound for a
// column that shows a field of the rows, else the type of the values its handlers supply.
namespace DevExpress.Data
{
    public enum UnboundColumnType
    {
        Bound,
        Object,
    }
}
