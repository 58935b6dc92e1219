// Stand-in for DevExpress.XtraLayout.SplitterItemFixedStyles (no registry serves DevExpress): which
// side of a splitter keeps its size.
namespace DevExpress.XtraLayout
{
    public enum SplitterItemFixedStyles
    {
        None,
        LeftTop,
    }
}
