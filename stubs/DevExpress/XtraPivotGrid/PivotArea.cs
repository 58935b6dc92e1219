// Stand-in for DevExpress.XtraPivotGrid.PivotArea (no registry serves DevExpress): the area of the grid a field stands in.
namespace DevExpress.XtraPivotGrid
{
    public enum PivotArea
    {
        RowArea = 0,
        ColumnArea = 1,
        FilterArea = 2,
        DataArea = 3
    }
}
