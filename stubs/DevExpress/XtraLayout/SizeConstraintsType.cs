// Stand-in for DevExpress.XtraLayout.SizeConstraintsType (no registry serves DevExpress): whether a
// layout item keeps its default size limits or the MinSize and MaxSize given.
namespace DevExpress.XtraLayout
{
    public enum SizeConstraintsType
    {
        Default,
        Custom,
    }
}
