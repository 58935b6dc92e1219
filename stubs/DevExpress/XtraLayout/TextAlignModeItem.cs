// Stand-in for DevExpress.XtraLayout.TextAlignModeItem (no registry serves DevExpress):
// CustomSize gives an item's text the width of its TextSize.
namespace DevExpress.XtraLayout
{
    public enum TextAlignModeItem
    {
        UseParentOptions = 0,
        AutoSize = 1,
        CustomSize = 2,
        AutoSizeInGroups = 3,
    }
}
