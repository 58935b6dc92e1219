// Stand-in for DevExpress.XtraGrid.Columns.GridColumnImageOptions (no registry serves DevExpress):
// the image shown in a column's header.
using System.Drawing;

namespace DevExpress.XtraGrid.Columns
{
    public class GridColumnImageOptions
    {
        public Image Image { get; set; }

        public StringAlignment Alignment { get; set; }
    }
}
