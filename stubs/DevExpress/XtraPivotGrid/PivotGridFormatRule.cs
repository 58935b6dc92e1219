// Stand-in for DevExpress.XtraPivotGrid.PivotGridFormatRule (no registry serves DevExpress): a conditional format on the cells of one
// measure.
using DevExpress.XtraEditors;

namespace DevExpress.XtraPivotGrid
{
    public class PivotGridFormatRule
    {
        internal PivotGridControl Owner { get; set; }

        public PivotGridField Measure { get; set; }

        public FormatConditionRuleBase Rule { get; set; }

        /// <summary>Whether the rule applies to the cell at the given row and column.</summary>
        public bool CheckValue(int rowIndex, int columnIndex)
        {
            if (Owner == null || Rule == null)
            {
                return false;
            }

            var cell = Owner.Cells.GetCellInfo(columnIndex, rowIndex);
            if (cell == null || (Measure != null && cell.DataField != Measure))
            {
                return false;
            }

            return Rule.IsFit(cell.Value);
        }
    }
}
