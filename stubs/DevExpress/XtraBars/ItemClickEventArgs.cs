// Stand-in for DevExpress.XtraBars.ItemClickEventArgs (no registry serves DevExpress): the bar
// item that was clicked.
using System;

namespace DevExpress.XtraBars
{
    public class ItemClickEventArgs : EventArgs
    {
        public ItemClickEventArgs(BarItem item)
        {
            Item = item;
        }

        public BarItem Item { get; }
    }
}
