// Stand-in for DevExpress.Utils.Locations (no registry serves DevExpress): a side of an element.
namespace DevExpress.Utils
{
    public enum Locations
    {
        Default,
        Bottom,
        Right,
    }
}
