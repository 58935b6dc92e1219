// Stand-in for DevExpress.XtraPivotGrid.PivotDrillDownDataRow (no registry serves DevExpress): one data source row behind a cell.
using System.Data;

namespace DevExpress.XtraPivotGrid
{
    public class PivotDrillDownDataRow
    {
        private readonly DataRow _row;

        internal PivotDrillDownDataRow(DataRow row, int listSourceRowIndex)
        {
            _row = row;
            ListSourceRowIndex = listSourceRowIndex;
        }

        public int ListSourceRowIndex { get; }

        /// <summary>The value of a data source column; null for DBNull.</summary>
        public object this[string fieldName]
        {
            get
            {
                var value = _row[fieldName];
                return value == System.DBNull.Value ? null : value;
            }
        }
    }
}
