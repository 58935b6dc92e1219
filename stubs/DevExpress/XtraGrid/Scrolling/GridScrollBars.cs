// Stand-in for DevExpress.XtraGrid.Scrolling (no registry serves DevExpress): the horizontal and
// vertical scroll bars of a GridControl, in pixels. The stand-in grid shows these in place of the
// DataGridView's own; moving one scrolls the columns or the rows.
using System.Windows.Forms;
using DevExpress.XtraEditors;

namespace DevExpress.XtraGrid.Scrolling
{
    public class HCrkScrollBar : ScrollBarBase
    {
        public HCrkScrollBar()
            : base(new HScrollBar())
        {
            Dock = DockStyle.Bottom;
            Height = SystemInformation.HorizontalScrollBarHeight;
        }
    }

    public class VCrkScrollBar : ScrollBarBase
    {
        public VCrkScrollBar()
            : base(new VScrollBar())
        {
            Dock = DockStyle.Right;
            Width = SystemInformation.VerticalScrollBarWidth;
        }
    }
}
