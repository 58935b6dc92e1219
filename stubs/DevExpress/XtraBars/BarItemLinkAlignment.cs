// Stand-in for DevExpress.XtraBars.BarItemLinkAlignment (no registry serves DevExpress).
namespace DevExpress.XtraBars
{
    public enum BarItemLinkAlignment
    {
        Default = 0,
        Left = 1,
        Right = 2,
    }
}
