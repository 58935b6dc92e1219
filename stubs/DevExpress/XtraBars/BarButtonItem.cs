// Stand-in for DevExpress.XtraBars.BarButtonItem (no registry serves DevExpress): a bar item
// shown as a button.
namespace DevExpress.XtraBars
{
    public class BarButtonItem : BarItem
    {
        public BarButtonItem()
        {
        }

        public BarButtonItem(BarManager manager, string caption)
            : base(manager, caption)
        {
        }
    }
}
