// Stand-in for DevExpress.XtraLayout.Utils.LayoutMode (no registry serves DevExpress): Regular
// stacks a group's items one below the other, Table puts them in the cells of its rows and
// columns.
namespace DevExpress.XtraLayout.Utils
{
    public enum LayoutMode
    {
        Regular = 0,
        Flow = 1,
        Table = 2,
    }
}
