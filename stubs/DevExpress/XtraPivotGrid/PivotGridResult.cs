// Stand-in for the DevExpress pivot grid's data engine (no registry serves DevExpress): groups the
// data source rows that pass the field filters by the values of the visible row and column
// fields and sums each visible data field per cell, with grand totals. Cell columns run over the
// column values times the data fields, then the grand total columns; cell rows run over the row
// values, then the grand total row (grand totals only where the area has fields).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace DevExpress.XtraPivotGrid
{
    internal class PivotGridResult
    {
        private readonly DataTable _table;
        private readonly List<int> _sourceRows;
        private readonly Dictionary<string, object> _cache = new Dictionary<string, object>();

        internal PivotGridResult(PivotGridControl owner, DataTable table)
        {
            _table = table;
            RowFields = owner.GetAreaFields(PivotArea.RowArea);
            ColumnFields = owner.GetAreaFields(PivotArea.ColumnArea);
            DataFields = owner.GetAreaFields(PivotArea.DataArea);

            _sourceRows = new List<int>();
            if (table != null)
            {
                var filtered = owner.Fields.Where(f => f.ExcludedValues.Count > 0 && f.Area != PivotArea.DataArea).ToList();
                for (var i = 0; i < table.Rows.Count; i++)
                {
                    if (filtered.All(f => !f.ExcludedValues.Contains(GetValue(i, f) ?? DBNull.Value)))
                    {
                        _sourceRows.Add(i);
                    }
                }
            }

            RowKeys = BuildKeys(owner, RowFields);
            ColumnKeys = BuildKeys(owner, ColumnFields);
        }

        public List<PivotGridField> RowFields { get; }

        public List<PivotGridField> ColumnFields { get; }

        public List<PivotGridField> DataFields { get; }

        public List<object[]> RowKeys { get; }

        public List<object[]> ColumnKeys { get; }

        public PivotGridField InnermostRowField => RowFields.Count > 0 ? RowFields[RowFields.Count - 1] : null;

        public PivotGridField InnermostColumnField => ColumnFields.Count > 0 ? ColumnFields[ColumnFields.Count - 1] : null;

        private int DataCount => Math.Max(1, DataFields.Count);

        /// <summary>
        /// Only value columns and grand totals are counted. This stub never produces the subtotal
        /// rows or columns that DevExpress shows by default after each value of an outer field when
        /// an area holds several fields.
        /// </summary>
        public int ColumnCount => DataFields.Count == 0 ? 0 : (ColumnKeys.Count + (ColumnFields.Count > 0 ? 1 : 0)) * DataCount;

        public int RowCount => DataFields.Count == 0 ? 0 : RowKeys.Count + (RowFields.Count > 0 ? 1 : 0);

        public bool IsGrandTotalRow(int rowIndex)
        {
            return RowFields.Count > 0 && rowIndex == RowKeys.Count;
        }

        public bool IsGrandTotalColumn(int columnIndex)
        {
            return ColumnFields.Count > 0 && columnIndex / DataCount == ColumnKeys.Count;
        }

        public PivotGridField GetDataField(int columnIndex)
        {
            return DataFields.Count == 0 ? null : DataFields[columnIndex % DataCount];
        }

        /// <summary>The column values of a cell column; null for the grand total.</summary>
        public object[] GetColumnKey(int columnIndex)
        {
            return IsGrandTotalColumn(columnIndex) ? null : ColumnKeys[columnIndex / DataCount];
        }

        public object[] GetRowKey(int rowIndex)
        {
            return IsGrandTotalRow(rowIndex) ? null : RowKeys[rowIndex];
        }

        public object GetValue(int listSourceRowIndex, PivotGridField field)
        {
            if (_table == null || string.IsNullOrEmpty(field.FieldName) || !_table.Columns.Contains(field.FieldName))
            {
                return null;
            }

            var value = _table.Rows[listSourceRowIndex][field.FieldName];
            return value == DBNull.Value ? null : value;
        }

        public object GetValue(int columnIndex, int rowIndex)
        {
            var key = columnIndex + ":" + rowIndex;
            if (_cache.TryGetValue(key, out var cached))
            {
                return cached;
            }

            var dataField = GetDataField(columnIndex);
            decimal sum = 0;
            var any = false;
            foreach (var row in GetCellRows(columnIndex, rowIndex))
            {
                var value = GetValue(row, dataField);
                if (value == null)
                {
                    continue;
                }

                // Each cell is the decimal sum of the data field's non-null values. DevExpress
                // instead applies the field's SummaryType, which can also be Count, Average, Min,
                // Max and others, but this stub offers no such choice.
                sum += Convert.ToDecimal(value);
                any = true;
            }

            object result = any ? (object)sum : null;
            _cache[key] = result;
            return result;
        }

        public PivotDrillDownDataSource CreateDrillDownDataSource(int columnIndex, int rowIndex)
        {
            return new PivotDrillDownDataSource(GetCellRows(columnIndex, rowIndex)
                .Select(i => new PivotDrillDownDataRow(_table.Rows[i], i))
                .ToList());
        }

        private IEnumerable<int> GetCellRows(int columnIndex, int rowIndex)
        {
            var rowKey = GetRowKey(rowIndex);
            var columnKey = GetColumnKey(columnIndex);
            return _sourceRows.Where(i => Matches(i, RowFields, rowKey) && Matches(i, ColumnFields, columnKey));
        }

        private bool Matches(int row, List<PivotGridField> fields, object[] key)
        {
            if (key == null)
            {
                return true;
            }

            for (var f = 0; f < fields.Count; f++)
            {
                if (!Equals(GetValue(row, fields[f]), key[f]))
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>The distinct value combinations of the fields, sorted field by field.</summary>
        private List<object[]> BuildKeys(PivotGridControl owner, List<PivotGridField> fields)
        {
            var keys = new List<object[]>();
            var firstRows = new List<int>();
            var seen = new HashSet<string>();
            foreach (var row in _sourceRows)
            {
                var key = fields.Select(f => GetValue(row, f)).ToArray();
                if (seen.Add(string.Join("\u0001", key.Select(v => v == null ? "\u0002" : v.GetType().Name + ":" + v))))
                {
                    keys.Add(key);
                    firstRows.Add(row);
                }
            }

            if (fields.Count == 0)
            {
                return new List<object[]> { new object[0] };
            }

            var order = Enumerable.Range(0, keys.Count).ToList();
            order.Sort((a, b) =>
            {
                for (var f = 0; f < fields.Count; f++)
                {
                    var result = Compare(owner, fields[f], keys[a][f], keys[b][f], firstRows[a], firstRows[b]);
                    if (result != 0)
                    {
                        return result;
                    }
                }

                return a.CompareTo(b);
            });
            return order.Select(i => keys[i]).ToList();
        }

        private static int Compare(PivotGridControl owner, PivotGridField field, object value1, object value2, int row1, int row2)
        {
            if (field.SortMode == PivotSortMode.Custom)
            {
                var e = new PivotGridCustomFieldSortEventArgs(owner, field, value1, value2, row1, row2);
                owner.RaiseCustomFieldSort(e);
                if (e.Handled)
                {
                    return e.Result;
                }
            }

            if (field.SortMode == PivotSortMode.DisplayText)
            {
                // DisplayText mode compares Convert.ToString of the raw values, so field
                // formatting plays no part. DevExpress, by contrast, compares the texts as they
                // are displayed.
                return string.Compare(Convert.ToString(value1), Convert.ToString(value2), StringComparison.CurrentCulture);
            }

            return Comparer.Default.Compare(value1, value2);
        }
    }
}
