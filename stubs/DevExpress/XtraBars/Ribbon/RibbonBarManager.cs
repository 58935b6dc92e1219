// Stand-in for DevExpress.XtraBars.Ribbon.RibbonBarManager (no registry serves DevExpress): hands
// out the ids of a ribbon's items and counts nested updates.
namespace DevExpress.XtraBars.Ribbon
{
    public class RibbonBarManager
    {
        private int lastId = -1;

        public int UpdateLevel { get; private set; }

        public int GetNewItemId()
        {
            return ++lastId;
        }

        public void BeginUpdate()
        {
            UpdateLevel++;
        }

        public void EndUpdate()
        {
            if (UpdateLevel > 0)
            {
                UpdateLevel--;
            }
        }
    }
}
