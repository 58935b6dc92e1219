// Stand-in for DevExpress.XtraBars.BarStaticItem (no registry serves DevExpress): a bar item
// that shows its caption as text.
using System.Drawing;

namespace DevExpress.XtraBars
{
    public class BarStaticItem : BarItem
    {
        public StringAlignment TextAlignment { get; set; } = StringAlignment.Near;
    }
}
