// Stand-in for DevExpress.XtraBars.Ribbon.RibbonBarManager (no registry serves DevExpress): hands
// out the ids of a ribbon's items.
namespace DevExpress.XtraBars.Ribbon
{
    public class RibbonBarManager
    {
        private int lastId = -1;

        public int GetNewItemId()
        {
            return ++lastId;
        }
    }
}
