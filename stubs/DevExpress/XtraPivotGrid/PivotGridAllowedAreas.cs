// Stand-in for DevExpress.XtraPivotGrid.PivotGridAllowedAreas (no registry serves DevExpress): the areas a field may be moved to.
namespace DevExpress.XtraPivotGrid
{
    [System.Flags]
    public enum PivotGridAllowedAreas
    {
        None = 0,
        RowArea = 1,
        ColumnArea = 2,
        FilterArea = 4,
        DataArea = 8,
        All = RowArea | ColumnArea | FilterArea | DataArea
    }
}
