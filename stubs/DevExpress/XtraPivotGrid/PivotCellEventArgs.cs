// Stand-in for DevExpress.XtraPivotGrid.PivotCellEventArgs (no registry serves DevExpress): one data cell: its position, fields,
// aggregated value and the data source rows behind it.
using System;

namespace DevExpress.XtraPivotGrid
{
    public class PivotCellEventArgs : EventArgs
    {
        private readonly PivotGridResult _result;

        internal PivotCellEventArgs(PivotGridResult result, int columnIndex, int rowIndex)
        {
            _result = result;
            ColumnIndex = columnIndex;
            RowIndex = rowIndex;
        }

        protected PivotCellEventArgs(PivotCellEventArgs cell)
            : this(cell._result, cell.ColumnIndex, cell.RowIndex)
        {
        }

        public int ColumnIndex { get; }

        public int RowIndex { get; }

        public PivotGridValueType RowValueType => _result.IsGrandTotalRow(RowIndex) ? PivotGridValueType.GrandTotal : PivotGridValueType.Value;

        public PivotGridValueType ColumnValueType => _result.IsGrandTotalColumn(ColumnIndex) ? PivotGridValueType.GrandTotal : PivotGridValueType.Value;

        /// <summary>The innermost row field of the cell; null for the grand total row.</summary>
        public PivotGridField RowField => RowValueType == PivotGridValueType.Value ? _result.InnermostRowField : null;

        /// <summary>The innermost column field of the cell; null for the grand total column.</summary>
        public PivotGridField ColumnField => ColumnValueType == PivotGridValueType.Value ? _result.InnermostColumnField : null;

        public PivotGridField DataField => _result.GetDataField(ColumnIndex);

        /// <summary>The aggregated value; null when no data source row falls in the cell.</summary>
        public object Value => _result.GetValue(ColumnIndex, RowIndex);

        public PivotDrillDownDataSource CreateDrillDownDataSource()
        {
            return _result.CreateDrillDownDataSource(ColumnIndex, RowIndex);
        }
    }
}
