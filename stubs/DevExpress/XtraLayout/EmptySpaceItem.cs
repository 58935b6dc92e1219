// Stand-in for DevExpress.XtraLayout.EmptySpaceItem (no registry serves DevExpress): free space in
// a layout: an item without caption or control that takes the height left over.
namespace DevExpress.XtraLayout
{
    public class EmptySpaceItem : LayoutControlItem
    {
        public EmptySpaceItem()
        {
            TextVisible = false;
        }

        internal override int PreferredHeight => 10;

        internal override bool Stretches => true;
    }
}
