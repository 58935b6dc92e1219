// Stand-in for DevExpress.XtraPivotGrid.PivotFieldValueItem (no registry serves DevExpress): one row or column value header: its side
// and nesting level.
namespace DevExpress.XtraPivotGrid
{
    public class PivotFieldValueItem
    {
        internal PivotFieldValueItem(bool isColumn, int level, PivotGridField field, object value)
        {
            IsColumn = isColumn;
            Level = level;
            Field = field;
            Value = value;
        }

        public bool IsColumn { get; }

        public int Level { get; }

        public PivotGridField Field { get; }

        public object Value { get; }
    }
}
