// Stand-in for enumerations of DevExpress.XtraGrid.Views.Base (no registry serves DevExpress):
// when a view shows its scroll bars.
namespace DevExpress.XtraGrid.Views.Base
{
    public enum ScrollVisibility
    {
        Auto,
        Never,
    }
}
