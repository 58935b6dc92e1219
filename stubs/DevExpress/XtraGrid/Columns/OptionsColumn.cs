// Stand-in for DevExpress.XtraGrid.Columns.OptionsColumn (no registry serves DevExpress): what the
// user may do with a column.
using DevExpress.Utils;

namespace DevExpress.XtraGrid.Columns
{
    /// <summary>
    /// Plain values: setting one notifies no view, unlike DevExpress, whose options raise a change
    /// event.
    /// </summary>
    public class OptionsColumn
    {
        public DefaultBoolean AllowSort { get; set; } = DefaultBoolean.Default;

        public bool AllowEdit { get; set; } = true;

        public bool ReadOnly { get; set; }

        public bool AllowFocus { get; set; } = true;

        public bool AllowMove { get; set; } = true;

        public bool AllowSize { get; set; } = true;

        public bool ShowCaption { get; set; } = true;

        public bool FixedWidth { get; set; }

        public DefaultBoolean AllowGroup { get; set; } = DefaultBoolean.Default;

        public DefaultBoolean ImmediateUpdateRowPosition { get; set; } = DefaultBoolean.Default;

        public bool AllowIncrementalSearch { get; set; } = true;

        public bool ShowInCustomizationForm { get; set; } = true;
    }
}
