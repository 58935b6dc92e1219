/*
 * Headers view info for one pivot area. It creates an ExtendPivotHeaderViewInfo for each field
 * header in that area.
 */
using DevExpress.XtraPivotGrid;
using DevExpress.XtraPivotGrid.Data;
using DevExpress.XtraPivotGrid.ViewInfo;

namespace Nortavex.Controls.Pivot.PivotGrid
{
    internal class ExtendPivotHeadersViewInfo : PivotHeadersViewInfo
    {
        public ExtendPivotHeadersViewInfo(
            PivotGridViewInfo viewInfo,
            PivotArea area)
            : base(viewInfo, area)
        { }


        /// <summary>
        /// Uses the inherited ViewInfo as the owning grid view info.
        /// </summary>
        protected override PivotHeaderViewInfoBase CreateHeaderViewInfo(
            PivotFieldItem field)
        {
            return new ExtendPivotHeaderViewInfo(ViewInfo, field);
        }
    }
}
