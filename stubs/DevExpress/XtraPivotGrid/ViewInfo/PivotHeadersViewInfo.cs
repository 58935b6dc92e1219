// Stand-in for DevExpress.XtraPivotGrid.ViewInfo.PivotHeadersViewInfo (no registry serves DevExpress): the headers of an area, each a
// PivotHeaderViewInfo.
using DevExpress.XtraPivotGrid.Data;

namespace DevExpress.XtraPivotGrid.ViewInfo
{
    public class PivotHeadersViewInfo : PivotHeadersViewInfoBase
    {
        public PivotHeadersViewInfo(PivotGridViewInfo viewInfo, PivotArea area)
            : base(viewInfo, area)
        {
        }

        protected override PivotHeaderViewInfoBase CreateHeaderViewInfo(PivotFieldItem field)
        {
            return new PivotHeaderViewInfo(ViewInfo, field);
        }
    }
}
