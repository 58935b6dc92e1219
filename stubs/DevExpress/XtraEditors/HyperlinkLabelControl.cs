// Stand-in for DevExpress.XtraEditors.HyperlinkLabelControl (no registry serves DevExpress): a
// LabelControl that reads its <href> markup as links (AllowHtmlString on), in the link colour.
using System.Drawing;
using System.Windows.Forms;
using DevExpress.Utils;

namespace DevExpress.XtraEditors
{
    public class HyperlinkLabelControl : LabelControl
    {
        public HyperlinkLabelControl()
        {
            AllowHtmlString = true;
        }

        public new HyperlinkLabelAppearance Appearance => (HyperlinkLabelAppearance)base.Appearance;

        public LinkBehavior LinkBehavior { get; set; }

        protected override AppearanceObject CreateAppearance() => new HyperlinkLabelAppearance();
    }

    public class HyperlinkLabelAppearance : AppearanceObject
    {
        public Color LinkColor { get; set; }
    }
}
