// Stand-in for DevExpress.Utils.Menu.DXMenuItemCollection (no registry serves DevExpress): the
// entries of a menu in display order.
using System.Collections.ObjectModel;

namespace DevExpress.Utils.Menu
{
    public class DXMenuItemCollection : Collection<DXMenuItem>
    {
        /// <summary>Brackets a batch of changes (the stand-in menus are built when shown).</summary>
        public void BeginUpdate()
        {
        }

        public void EndUpdate()
        {
        }
    }
}
