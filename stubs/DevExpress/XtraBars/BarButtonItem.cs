// Stand-in for DevExpress.XtraBars.BarButtonItem (no registry serves DevExpress): a bar item
// shown as a button.
namespace DevExpress.XtraBars
{
    public class BarButtonItem : BarItem
    {
    }
}
