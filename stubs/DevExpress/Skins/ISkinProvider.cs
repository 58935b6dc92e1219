// Stand-in for DevExpress.Skins.ISkinProvider (no registry serves DevExpress): what names the skin
// an element is painted with.
namespace DevExpress.Skins
{
    public interface ISkinProvider
    {
        string SkinName { get; }
    }
}
