// Stand-in helper (no registry serves DevExpress): makes the WinForms tool strip item that shows
// a bar item link in a bar, popup menu or ribbon toolbar; a sub item becomes a drop-down of its
// own links, a check item a checkable item, an edit item a combo box or label.
using System.Drawing;
using System.Windows.Forms;
using DevExpress.XtraEditors.Repository;

namespace DevExpress.XtraBars
{
    internal static class BarItemMenu
    {
        public static ToolStripItem CreateToolStripItem(BarItemLink link, RepositoryItemCollection repository = null)
        {
            var item = link.Item;
            ToolStripItem result;
            if (item is BarSubItem sub)
            {
                var dropDown = new ToolStripDropDownButton();
                FillItems(dropDown.DropDownItems, sub.ItemLinks);
                result = dropDown;
            }
            else if (item is BarStaticItem)
            {
                result = new ToolStripLabel();
            }
            else if (item is BarEditItem editItem && !(editItem.Edit is RepositoryItemMarqueeProgressBar))
            {
                var host = new ToolStripControlHost(BarEditor.Create(editItem)) { ToolTipText = item.Caption };
                item.AddLink(() => host.Enabled = item.Enabled);
                return host;
            }
            else if (item is BarButtonItem split && split.DropDownEnabled && (split.ButtonStyle == BarButtonStyle.DropDown || split.ButtonStyle == BarButtonStyle.CheckDropDown))
            {
                var splitButton = new ToolStripSplitButton();
                splitButton.ButtonClick += (s, e) => item.PerformClick();
                splitButton.DropDownOpening += (s, e) => split.DropDownControl?.ShowPopup(splitButton);
                splitButton.DropDownItems.Add(new ToolStripSeparator());
                item.AddLink(() => splitButton.BackColor = split.Down ? SystemColors.GradientActiveCaption : SystemColors.Control);
                result = splitButton;
                return Finish(link, result);
            }
            else
            {
                // This branch also takes an edit item whose editor is a marquee progress bar. That
                // item shows as a plain button with its caption, where DevExpress shows the
                // running progress bar.
                var button = new ToolStripButton();
                if (item is BarCheckItem check)
                {
                    item.AddLink(() => button.Checked = check.Checked);
                }
                else if (item is BarButtonItem pressed)
                {
                    item.AddLink(() => button.Checked = pressed.Down);
                }

                result = button;
            }

            result.Click += (s, e) => item.PerformClick();
            return Finish(link, result);
        }

        private static ToolStripItem Finish(BarItemLink link, ToolStripItem result)
        {
            var item = link.Item;
            item.AddLink(() =>
            {
                result.Text = link.Caption;
                // Only ImageOptions.Image is shown, so an item whose image is set only through
                // ImageUri shows none here, unlike DevExpress, which draws that built-in image.
                result.Image = item.ImageOptions.Image;
                result.ToolTipText = item.Hint;
                result.Enabled = item.Enabled;
                result.Visible = item.IsVisible && link.Visible;
                if (!item.ItemAppearance.Normal.ForeColor.IsEmpty)
                {
                    result.ForeColor = item.ItemAppearance.Normal.ForeColor;
                }
            });
            return result;
        }

        /// <summary>Menu items for the links, with a separator before each link that begins a group.</summary>
        public static void FillItems(ToolStripItemCollection target, BarItemLinkCollection links)
        {
            for (var i = 0; i < links.Count; i++)
            {
                if (links[i].BeginGroup && target.Count > 0)
                {
                    target.Add(new ToolStripSeparator());
                }

                target.Add(CreateMenuItem(links[i]));
            }
        }

        private static ToolStripItem CreateMenuItem(BarItemLink link)
        {
            var item = link.Item;
            var menuItem = new ToolStripMenuItem();
            if (item is BarSubItem sub)
            {
                FillItems(menuItem.DropDownItems, sub.ItemLinks);
            }
            else
            {
                menuItem.Click += (s, e) => item.PerformClick();
            }

            item.AddLink(() =>
            {
                menuItem.Text = link.Caption;
                menuItem.Image = item.ImageOptions.Image;
                menuItem.Enabled = item.Enabled;
                menuItem.Visible = item.IsVisible && link.Visible;
                menuItem.Checked = item is BarCheckItem check && check.Checked;
            });
            return menuItem;
        }
    }
}
