// Stand-in for DevExpress.XtraGrid.Menu.GridViewMenu (no registry serves DevExpress): a context
// menu of a view whose built-in entries are tagged with their GridStringId.
using System.Linq;
using DevExpress.Utils.Menu;
using DevExpress.XtraGrid.Localization;
using DevExpress.XtraGrid.Views.Grid;

namespace DevExpress.XtraGrid.Menu
{
    public class GridViewMenu : DXPopupMenu
    {
        public GridViewMenu(GridView view)
        {
            View = view;
        }

        public GridView View { get; }

        /// <summary>Removes the built-in entry with the id.</summary>
        public void Remove(GridStringId id)
        {
            foreach (var item in Items.Where(i => i.Tag is GridStringId tag && tag == id).ToList())
            {
                Items.Remove(item);
            }
        }
    }
}
