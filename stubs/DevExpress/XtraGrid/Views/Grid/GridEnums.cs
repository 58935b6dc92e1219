// Stand-in for enumerations of DevExpress.XtraGrid.Views.Grid (no registry serves DevExpress):
// multi-selection modes, group footers and scroll styles of a table view.
using System;

namespace DevExpress.XtraGrid.Views.Grid
{
    public enum GridMultiSelectMode
    {
        RowSelect,
        CheckBoxRowSelect,
    }

    public enum GroupFooterShowMode
    {
        Hidden,
        VisibleIfExpanded,
    }

    [Flags]
    public enum ScrollStyleFlags
    {
        None = 0,
    }
}
