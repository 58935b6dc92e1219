// Stand-in for DevExpress.XtraPivotGrid.PivotSortLocation (no registry serves DevExpress): whether values are compared as shown or by their data source rows.
namespace DevExpress.XtraPivotGrid
{
    public enum PivotSortLocation
    {
        Pivot,
        DataSource
    }
}
