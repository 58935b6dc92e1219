/*
 * View info that builds ExtendPivotHeadersViewInfo for each header area, so the custom header and
 * filter chain is used.
 */
using DevExpress.XtraPivotGrid;
using DevExpress.XtraPivotGrid.Data;
using DevExpress.XtraPivotGrid.ViewInfo;

namespace Nortavex.Controls.Pivot.PivotGrid
{
    internal class ExtendPivotGridViewInfo : PivotGridViewInfo
    {
        public ExtendPivotGridViewInfo(PivotGridViewInfoData data)
            : base(data)
        { }


        /// <summary>
        /// The index i is cast directly to PivotArea.
        /// </summary>
        protected override PivotHeadersViewInfoBase CreateHeadersViewInfo(int i)
        {
            return new ExtendPivotHeadersViewInfo(this, (PivotArea)i);
        }
    }
}
