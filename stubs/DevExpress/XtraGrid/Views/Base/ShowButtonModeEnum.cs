// Stand-in for DevExpress.XtraGrid.Views.Base.ShowButtonModeEnum (no registry serves DevExpress):
// when the buttons of a cell's editor show.
namespace DevExpress.XtraGrid.Views.Base
{
    public enum ShowButtonModeEnum
    {
        Default,
        ShowAlways,
        ShowForFocusedRow,
    }
}
