/*
 * Pivot grid control whose data object is ExtendPivotGridViewInfoData, the entry point for the
 * custom pieces.
 */
using DevExpress.XtraPivotGrid.Customization;
using DevExpress.XtraPivotGrid.Data;
using DevExpress.XtraPivotGrid.ViewInfo;

namespace Nortavex.Controls.Pivot.PivotGrid
{
    public class ExtendPivotGridControl : DevExpress.XtraPivotGrid.PivotGridControl
    {
        /// <summary>
        /// Static fields shared by all instances. Both must be non-null when CreateData runs, or
        /// the data constructor throws.
        /// </summary>
        internal static string DimensionsFolderName;
        internal static string MeasuresFolderName;


        protected override PivotGridViewInfoData CreateData()
        {
            return new ExtendPivotGridViewInfoData(
                this,
                DimensionsFolderName,
                MeasuresFolderName);
        }
    }
}
