// Stand-in for DevExpress.XtraLayout.SimpleLabelItem (no registry serves DevExpress): a caption
// alone in a layout, shown by a WinForms Label.
using System.Windows.Forms;

namespace DevExpress.XtraLayout
{
    public class SimpleLabelItem : BaseLayoutItem
    {
        private readonly Label label = new Label { AutoEllipsis = true };

        internal override Control Host => label;

        internal override int PreferredHeight => label.PreferredHeight + 8;

        internal override bool Stretches => false;

        internal override void OnAppearanceChanged()
        {
            label.Text = TextVisible ? Text : string.Empty;
            base.OnAppearanceChanged();
        }
    }
}
