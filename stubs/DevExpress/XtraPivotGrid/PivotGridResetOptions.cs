// Stand-in for DevExpress.XtraPivotGrid.PivotGridResetOptions (no registry serves DevExpress): which options a layout restore resets first.
namespace DevExpress.XtraPivotGrid
{
    [System.Flags]
    public enum PivotGridResetOptions
    {
        None = 0,
        OptionsView = 1,
        OptionsCustomization = 2,
        OptionsFilterPopup = 4,
        OptionsMenu = 8,
        All = OptionsView | OptionsCustomization | OptionsFilterPopup | OptionsMenu
    }
}
