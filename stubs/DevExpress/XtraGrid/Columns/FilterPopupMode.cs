// Stand-in for DevExpress.XtraGrid.Columns.FilterPopupMode (no registry serves DevExpress): the
// kind of popup a column's filter button opens.
namespace DevExpress.XtraGrid.Columns
{
    public enum FilterPopupMode
    {
        Default,
        List,
    }
}
