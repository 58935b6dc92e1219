// Stand-in for DevExpress.XtraPivotGrid.PivotGridHitInfo (no registry serves DevExpress): what lies under a point of the grid.
namespace DevExpress.XtraPivotGrid
{
    public class PivotGridHitInfo
    {
        public PivotGridHitInfo(PivotGridHitTest hitTest, PivotGridField field)
        {
            HitTest = hitTest;
            Field = field;
        }

        public PivotGridHitTest HitTest { get; }

        /// <summary>The field whose header or value is under the point, if any.</summary>
        public PivotGridField Field { get; }
    }
}
