// Stand-in for DevExpress.XtraLayout.BaseLayoutItemImageOptions (no registry serves DevExpress):
// the image shown by a layout item's caption.
using System.Drawing;

namespace DevExpress.XtraLayout
{
    public class BaseLayoutItemImageOptions
    {
        public Image Image { get; set; }

        public ContentAlignment Alignment { get; set; }
    }
}
