// Stand-in for DevExpress.XtraPivotGrid.PivotGridHitTest (no registry serves DevExpress): the part of the grid under a point: a field value, a data cell or a header.
namespace DevExpress.XtraPivotGrid
{
    public enum PivotGridHitTest
    {
        None,
        Value,
        Cell,
        HeadersArea
    }
}
