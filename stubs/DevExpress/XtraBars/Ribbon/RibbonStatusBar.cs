// Stand-in for DevExpress.XtraBars.Ribbon.RibbonStatusBar (no registry serves DevExpress): a
// WinForms StatusStrip, shown again after each change of its links. A static item is a status
// label; an edit item with a marquee progress bar is a running ToolStripProgressBar, which with
// AutoFillWidth takes the width left over; other items are buttons (split buttons with a
// drop-down style), which the ribbon's CustomDrawItem may draw over.
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using DevExpress.XtraEditors.Repository;

namespace DevExpress.XtraBars.Ribbon
{
    /// <summary>
    /// Here the status bar is a WinForms StatusStrip, so it exposes StatusStrip members such as
    /// Items and SizingGrip; the DevExpress RibbonStatusBar is not a ToolStrip and draws its item
    /// links itself.
    /// </summary>
    public class RibbonStatusBar : StatusStrip
    {
        private RibbonControl ribbon;

        public RibbonStatusBar()
        {
            Dock = DockStyle.Bottom;
            SizingGrip = false;
            ItemLinks = new BarItemLinkCollection(null, e => ShowLinks());
        }

        /// <summary>The ribbon the status bar belongs to; it becomes the ribbon's StatusBar.</summary>
        public RibbonControl Ribbon
        {
            get => ribbon;
            set
            {
                ribbon = value;
                if (value != null)
                {
                    value.StatusBar = this;
                }
            }
        }

        public BarItemLinkCollection ItemLinks { get; }

        protected override void OnSizeChanged(System.EventArgs e)
        {
            base.OnSizeChanged(e);
            FitFillItems();
        }

        private void ShowLinks()
        {
            foreach (var old in Items.Cast<ToolStripItem>().ToArray())
            {
                old.Dispose();
            }

            Items.Clear();
            for (var i = 0; i < ItemLinks.Count; i++)
            {
                Items.Add(CreateItem(ItemLinks[i]));
            }

            FitFillItems();
        }

        private ToolStripItem CreateItem(BarItemLink barLink)
        {
            var item = barLink.Item;
            ToolStripItem link;
            if (item is BarEditItem editItem && editItem.Edit is RepositoryItemMarqueeProgressBar progress)
            {
                var bar = new ToolStripProgressBar { Style = ProgressBarStyle.Marquee };
                if (!progress.StartColor.IsEmpty)
                {
                    bar.ForeColor = progress.StartColor;
                }

                link = bar;
            }
            else if (item is BarStaticItem staticItem)
            {
                var label = new ToolStripStatusLabel();
                label.TextAlign = staticItem.TextAlignment == StringAlignment.Far ? ContentAlignment.MiddleRight
                    : staticItem.TextAlignment == StringAlignment.Center ? ContentAlignment.MiddleCenter
                    : ContentAlignment.MiddleLeft;
                label.Click += (s, e) => item.PerformClick();
                link = label;
            }
            else
            {
                link = BarItemMenu.CreateToolStripItem(barLink);
                link.Paint += (s, e) => ribbon?.RaiseCustomDrawItem(barLink, link, e);
            }

            link.Alignment = item.Alignment == BarItemLinkAlignment.Right ? ToolStripItemAlignment.Right : ToolStripItemAlignment.Left;
            item.AddLink(() =>
            {
                if (link.IsDisposed)
                {
                    return;
                }

                if (!(link is ToolStripProgressBar))
                {
                    link.Text = barLink.Caption;
                }

                link.Enabled = item.Enabled;
                link.Visible = item.IsVisible;
                FitFillItems();
            });
            return link;
        }

        /// <summary>Gives the AutoFillWidth items the width the other shown links leave.</summary>
        private void FitFillItems()
        {
            var used = 0;
            var fill = 0;
            for (var i = 0; i < ItemLinks.Count && i < Items.Count; i++)
            {
                if (!ItemLinks[i].Item.IsVisible)
                {
                    continue;
                }

                if (ItemLinks[i].Item is BarEditItem editItem && editItem.AutoFillWidth)
                {
                    fill++;
                }
                else
                {
                    used += Items[i].Width + Items[i].Margin.Horizontal;
                }
            }

            if (fill == 0)
            {
                return;
            }

            var width = System.Math.Max(50, (ClientSize.Width - Padding.Horizontal - used - 8) / fill);
            for (var i = 0; i < ItemLinks.Count && i < Items.Count; i++)
            {
                if (ItemLinks[i].Item is BarEditItem editItem && editItem.AutoFillWidth)
                {
                    Items[i].AutoSize = false;
                    Items[i].Width = width;
                }
            }
        }
    }
}
