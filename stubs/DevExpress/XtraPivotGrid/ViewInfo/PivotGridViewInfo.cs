// Stand-in for DevExpress.XtraPivotGrid.ViewInfo.PivotGridViewInfo (no registry serves DevExpress): the view of a grid: one headers
// view info per area (row, column, filter, data), made by CreateHeadersViewInfo.
using System.Linq;
using DevExpress.XtraPivotGrid.Data;

namespace DevExpress.XtraPivotGrid.ViewInfo
{
    public class PivotGridViewInfo
    {
        private PivotHeadersViewInfoBase[] _headers;

        public PivotGridViewInfo(PivotGridViewInfoData data)
        {
            Data = data;
        }

        public PivotGridViewInfoData Data { get; }

        public PivotHeadersViewInfoBase RowAreaFields => GetHeaders(PivotArea.RowArea);

        public PivotHeadersViewInfoBase ColumnAreaFields => GetHeaders(PivotArea.ColumnArea);

        public PivotHeadersViewInfoBase GetHeaders(PivotArea area)
        {
            if (_headers == null)
            {
                _headers = Enumerable.Range(0, 4).Select(CreateHeadersViewInfo).ToArray();
            }

            return _headers[(int)area];
        }

        /// <summary>The header of a visible field, or null.</summary>
        public PivotHeaderViewInfoBase FindHeader(PivotGridField field)
        {
            return GetHeaders(field.Area).Headers.FirstOrDefault(h => h.Field.Field == field);
        }

        internal void Reset()
        {
            _headers = null;
        }

        protected virtual PivotHeadersViewInfoBase CreateHeadersViewInfo(int i)
        {
            return new PivotHeadersViewInfo(this, (PivotArea)i);
        }
    }
}
