// Stand-in for DevExpress.XtraLayout.EmptySpaceItem (no registry serves DevExpress): free space in
// a layout, shown by an empty WinForms Panel that takes the height left over.
using System.Windows.Forms;

namespace DevExpress.XtraLayout
{
    public class EmptySpaceItem : BaseLayoutItem
    {
        private readonly Panel panel = new Panel();

        internal override Control Host => panel;

        internal override int PreferredHeight => 10;

        internal override bool Stretches => true;
    }
}
