// Stand-in for DevExpress.XtraGrid.Columns.TileViewColumn (no registry serves DevExpress): a
// column of a TileView.
namespace DevExpress.XtraGrid.Columns
{
    public class TileViewColumn : GridColumn
    {
    }
}
