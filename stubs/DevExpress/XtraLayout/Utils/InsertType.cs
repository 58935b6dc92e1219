// Stand-in for DevExpress.XtraLayout.Utils.InsertType (no registry serves DevExpress): where a new
// layout item goes next to the item it is placed by.
namespace DevExpress.XtraLayout.Utils
{
    public enum InsertType
    {
        Left = 0,
        Right = 1,
        Top = 2,
        Bottom = 3,
    }
}
