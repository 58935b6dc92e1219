// Stand-in for DevExpress.XtraLayout.SplitterItem (no registry serves DevExpress): a divider
// between layout items, shown by a WinForms Splitter.
using System.Windows.Forms;

namespace DevExpress.XtraLayout
{
    public class SplitterItem : LayoutControlItem
    {
        private readonly Splitter splitter = new Splitter();

        public SplitterItem()
        {
            TextVisible = false;
        }

        /// <summary>The splitter's place as the designer gave it; the stand-in groups stack their items.</summary>
        public int Position { get; set; }

        public SplitterItemFixedStyles FixedStyle { get; set; }

        internal override Control Host => splitter;

        internal override int PreferredHeight => 5;

        internal override bool Stretches => false;
    }
}
