// Stand-in for DevExpress.XtraPivotGrid.PivotTotalsLocation (no registry serves DevExpress): where total columns stand relative to their values.
namespace DevExpress.XtraPivotGrid
{
    public enum PivotTotalsLocation
    {
        Far,
        Near
    }
}
