// Stand-in for DevExpress.XtraEditors.TableLayout (no registry serves DevExpress): the rows,
// columns and spans of a tile's table layout.
namespace DevExpress.XtraEditors.TableLayout
{
    public class TableDefinitionLength
    {
        public double Value { get; set; }
    }

    public class TableRowDefinition
    {
        public TableDefinitionLength Length { get; } = new TableDefinitionLength();

        public bool AutoHeight { get; set; }
    }

    public class TableColumnDefinition
    {
        public TableDefinitionLength Length { get; } = new TableDefinitionLength();
    }

    public class TableSpan
    {
        public int RowIndex { get; set; }

        public int ColumnIndex { get; set; }

        public int ColumnSpan { get; set; } = 1;
    }
}
