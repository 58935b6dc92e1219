// Stand-in for DevExpress.XtraGrid.Views.Tile.TileViewColumn (no registry serves DevExpress): a
// column of a TileView.
using DevExpress.XtraGrid.Columns;

namespace DevExpress.XtraGrid.Views.Tile
{
    public class TileViewColumn : GridColumn
    {
    }
}
