// Stand-in for DevExpress.Utils.Menu.DXMenuItemCollection (no registry serves DevExpress): the
// entries of a menu in display order.
using System.Collections.ObjectModel;

namespace DevExpress.Utils.Menu
{
    public class DXMenuItemCollection : Collection<DXMenuItem>
    {
    }
}
