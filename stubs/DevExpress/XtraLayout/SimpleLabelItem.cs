// Stand-in for DevExpress.XtraLayout.SimpleLabelItem (no registry serves DevExpress): a caption
// alone in a layout, shown by a WinForms Label; a click on it raises Click.
using System;
using System.Windows.Forms;

namespace DevExpress.XtraLayout
{
    public class SimpleLabelItem : LayoutControlItem
    {
        private readonly Label label = new Label { AutoEllipsis = true };

        public SimpleLabelItem()
        {
            label.Click += (s, e) => Click?.Invoke(this, e);
        }

        public event EventHandler Click;

        internal override Control Host => label;

        internal override int PreferredHeight => label.PreferredHeight + 8;

        internal override bool Stretches => false;

        internal override void OnAppearanceChanged()
        {
            if (label == null)
            {
                return;
            }

            label.Text = TextVisible ? Text : string.Empty;
            label.ForeColor = AppearanceItemCaption.ForeColor.IsEmpty ? label.ForeColor : AppearanceItemCaption.ForeColor;
            label.Font = AppearanceItemCaption.Font ?? label.Font;
            base.OnAppearanceChanged();
        }
    }
}
