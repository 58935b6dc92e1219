// Stand-in for DevExpress.XtraLayout.SimpleSeparator (no registry serves DevExpress): a thin line
// between layout items, shown by a sunken WinForms Label.
using System.Windows.Forms;

namespace DevExpress.XtraLayout
{
    public class SimpleSeparator : LayoutControlItem
    {
        private readonly Label line = new Label { BorderStyle = BorderStyle.Fixed3D, Height = 2, AutoSize = false };

        public SimpleSeparator()
        {
            TextVisible = false;
        }

        internal override Control Host => line;

        internal override int PreferredHeight => 2;

        internal override bool Stretches => false;
    }
}
