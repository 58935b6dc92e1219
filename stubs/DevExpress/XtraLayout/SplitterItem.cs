// Stand-in for DevExpress.XtraLayout.SplitterItem (no registry serves DevExpress): a divider
// between layout items, shown by a WinForms Splitter.
using System.Windows.Forms;

namespace DevExpress.XtraLayout
{
    public class SplitterItem : BaseLayoutItem
    {
        private readonly Splitter splitter = new Splitter();

        internal override Control Host => splitter;

        internal override int PreferredHeight => 5;

        internal override bool Stretches => false;
    }
}
