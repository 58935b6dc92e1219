// Stand-in for DevExpress.XtraPivotGrid.PivotDrillDownDataSource (no registry serves DevExpress): the data source rows a cell
// aggregates.
using System.Collections;
using System.Collections.Generic;

namespace DevExpress.XtraPivotGrid
{
    public class PivotDrillDownDataSource : IEnumerable<PivotDrillDownDataRow>
    {
        private readonly List<PivotDrillDownDataRow> _rows;

        internal PivotDrillDownDataSource(List<PivotDrillDownDataRow> rows)
        {
            _rows = rows;
        }

        public int RowCount => _rows.Count;

        public PivotDrillDownDataRow this[int index] => _rows[index];

        public IEnumerator<PivotDrillDownDataRow> GetEnumerator()
        {
            return _rows.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }
}
