// Stand-in for DevExpress.Utils.Menu.MenuManagerHelper (no registry serves DevExpress): shows a
// popup menu at a point of a control, as the WinForms menu its items make.
using System.Drawing;
using System.Windows.Forms;

namespace DevExpress.Utils.Menu
{
    public static class MenuManagerHelper
    {
        public static void ShowMenu(DXPopupMenu menu, object lookAndFeel, object menuManager, Control control, Point position)
        {
            menu.ToContextMenuStrip().Show(control, position);
        }
    }
}
