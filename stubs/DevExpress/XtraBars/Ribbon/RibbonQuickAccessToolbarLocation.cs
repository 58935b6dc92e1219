// Stand-in for DevExpress.XtraBars.Ribbon.RibbonQuickAccessToolbarLocation (no registry serves
// DevExpress).
namespace DevExpress.XtraBars.Ribbon
{
    public enum RibbonQuickAccessToolbarLocation
    {
        Default = 0,
        Above = 1,
        Below = 2,
        Hidden = 3,
    }
}
