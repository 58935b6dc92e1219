// Stand-in for enumerations of DevExpress.XtraLayout.Utils (no registry serves DevExpress): where
// an item is moved or inserted and which way a layout runs.
namespace DevExpress.XtraLayout.Utils
{
    public enum MoveType
    {
        Inside,
    }

    public enum InsertLocation
    {
        Before,
        After,
    }

    public enum LayoutType
    {
        Horizontal,
        Vertical,
    }
}
