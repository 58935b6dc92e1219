// Stand-in for DevExpress.XtraPivotGrid.ViewInfo.PivotHeadersViewInfoBase (no registry serves DevExpress): the headers of the visible
// fields of one area; LevelCount is their number.
using System.Collections.Generic;
using System.Linq;
using DevExpress.XtraPivotGrid.Data;

namespace DevExpress.XtraPivotGrid.ViewInfo
{
    public abstract class PivotHeadersViewInfoBase
    {
        private List<PivotHeaderViewInfoBase> _headers;

        protected PivotHeadersViewInfoBase(PivotGridViewInfo viewInfo, PivotArea area)
        {
            ViewInfo = viewInfo;
            Area = area;
        }

        public PivotGridViewInfo ViewInfo { get; }

        public PivotArea Area { get; }

        public int LevelCount => Headers.Count;

        public IList<PivotHeaderViewInfoBase> Headers
        {
            get
            {
                if (_headers == null)
                {
                    var grid = ViewInfo.Data.PivotGrid;
                    _headers = grid == null
                        ? new List<PivotHeaderViewInfoBase>()
                        : grid.GetAreaFields(Area).Select(f => CreateHeaderViewInfo(new PivotFieldItem(f))).ToList();
                }

                return _headers;
            }
        }

        protected abstract PivotHeaderViewInfoBase CreateHeaderViewInfo(PivotFieldItem field);
    }
}
