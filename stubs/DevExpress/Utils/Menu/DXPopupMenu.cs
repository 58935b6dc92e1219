// Stand-in for DevExpress.Utils.Menu.DXPopupMenu (no registry serves DevExpress): the root of a
// context menu; ToContextMenuStrip builds the WinForms menu that is shown.
using System.Windows.Forms;

namespace DevExpress.Utils.Menu
{
    public class DXPopupMenu : DXSubMenuItem, System.IDisposable
    {
        private ContextMenuStrip shown;

        /// <summary>The WinForms menu that shows the items (the last one made is closed by HidePopup).</summary>
        public ContextMenuStrip ToContextMenuStrip()
        {
            var strip = new ContextMenuStrip();
            AddItems(strip.Items, Items);
            shown = strip;
            return strip;
        }

        public void HidePopup()
        {
            shown?.Close();
        }

        public void Dispose()
        {
            shown?.Dispose();
            shown = null;
        }

        private static void AddItems(ToolStripItemCollection target, DXMenuItemCollection items)
        {
            foreach (var item in items)
            {
                if (!item.Visible)
                {
                    continue;
                }

                if (item.BeginGroup && target.Count > 0)
                {
                    target.Add(new ToolStripSeparator());
                }

                var menuItem = new ToolStripMenuItem(item.Caption, item.Image) { Tag = item.Tag, Enabled = item.Enabled, Checked = item is DXMenuCheckItem check && check.Checked };
                var source = item;
                menuItem.Click += (o, e) => source.PerformClick();
                if (item is DXSubMenuItem subMenu)
                {
                    menuItem.DropDownOpening += (o, e) => subMenu.OnBeforePopup();
                    AddItems(menuItem.DropDownItems, subMenu.Items);
                }

                target.Add(menuItem);
            }
        }
    }
}
