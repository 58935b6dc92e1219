// Stand-in for DevExpress.XtraGrid.GridFormatRule (no registry serves DevExpress): a conditional
// format of a view: the rule, the column it applies to and whether the whole row takes it.
using DevExpress.XtraEditors;
using DevExpress.XtraGrid.Columns;

namespace DevExpress.XtraGrid
{
    public class GridFormatRule
    {
        public string Name { get; set; }

        public GridColumn Column { get; set; }

        public bool ApplyToRow { get; set; }

        public bool Enabled { get; set; } = true;

        public FormatConditionRuleBase Rule { get; set; }
    }
}
