// Stand-in for DevExpress.XtraGrid.Localization.GridStringId (no registry serves DevExpress): the
// ids of a view's menu entries (the stand-in menus tag their entries with them).
namespace DevExpress.XtraGrid.Localization
{
    public enum GridStringId
    {
        MenuColumnSortAscending,
        MenuColumnSortDescending,
        MenuColumnClearSorting,
        MenuColumnGroup,
        MenuColumnGroupBox,
    }
}
