// Stand-in for DevExpress.XtraGrid.Views.Grid.ViewInfo.GridRowCellState (no registry serves
// DevExpress): the states a row or cell is painted in.
using System;

namespace DevExpress.XtraGrid.Views.Grid.ViewInfo
{
    [Flags]
    public enum GridRowCellState
    {
        Default = 0,
        Focused = 2,
        Selected = 4,
        GridFocused = 8,
        FocusedAndGridFocused = Focused | GridFocused,
        Even = 16,
        Odd = 32,
    }
}
