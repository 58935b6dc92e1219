// Stand-in for DevExpress.XtraPivotGrid.PivotGridValueType (no registry serves DevExpress): the kind of a row or column value.
namespace DevExpress.XtraPivotGrid
{
    public enum PivotGridValueType
    {
        Value,
        Total,
        GrandTotal,
        CustomTotal
    }
}
