// Stand-in for DevExpress.XtraPivotGrid.PivotGridCustomFieldSortEventArgs (no registry serves DevExpress): asks a handler to compare
// two values of a field with SortMode Custom; Result counts only when Handled is set.
using System;

namespace DevExpress.XtraPivotGrid
{
    public class PivotGridCustomFieldSortEventArgs : EventArgs
    {
        private readonly PivotGridControl _owner;

        internal PivotGridCustomFieldSortEventArgs(PivotGridControl owner, PivotGridField field, object value1, object value2,
            int listSourceRowIndex1, int listSourceRowIndex2)
        {
            _owner = owner;
            Field = field;
            Value1 = value1;
            Value2 = value2;
            ListSourceRowIndex1 = listSourceRowIndex1;
            ListSourceRowIndex2 = listSourceRowIndex2;
        }

        public PivotGridField Field { get; }

        public object Value1 { get; }

        public object Value2 { get; }

        public int ListSourceRowIndex1 { get; }

        public int ListSourceRowIndex2 { get; }

        /// <summary>The stand-in always sorts the values of the data source rows.</summary>
        public PivotSortLocation SortLocation => PivotSortLocation.DataSource;

        public int Result { get; set; }

        public bool Handled { get; set; }

        public object GetListSourceColumnValue(int listSourceRowIndex, string columnName)
        {
            return _owner.GetListSourceColumnValue(listSourceRowIndex, columnName);
        }
    }
}
