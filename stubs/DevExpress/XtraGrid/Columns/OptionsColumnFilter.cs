// Stand-in for DevExpress.XtraGrid.Columns.OptionsColumnFilter (no registry serves DevExpress):
// whether the user may filter by a column.
namespace DevExpress.XtraGrid.Columns
{
    public class OptionsColumnFilter
    {
        public bool AllowFilter { get; set; } = true;

        public FilterPopupMode FilterPopupMode { get; set; }
    }
}
