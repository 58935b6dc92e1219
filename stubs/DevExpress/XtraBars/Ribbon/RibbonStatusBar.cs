// Stand-in for DevExpress.XtraBars.Ribbon.RibbonStatusBar (no registry serves DevExpress): a
// WinForms StatusStrip. A static item is a status label; an edit item with a marquee progress
// bar is a running ToolStripProgressBar, which with AutoFillWidth takes the width left over.
using System.Drawing;
using System.Windows.Forms;
using DevExpress.XtraEditors.Repository;

namespace DevExpress.XtraBars.Ribbon
{
    public class RibbonStatusBar : StatusStrip
    {
        public RibbonStatusBar()
        {
            Dock = DockStyle.Bottom;
            SizingGrip = false;
            ItemLinks = new BarItemLinkCollection(link => AddLink(link.Item));
        }

        public RibbonControl Ribbon { get; set; }

        public BarItemLinkCollection ItemLinks { get; }

        private void AddLink(BarItem item)
        {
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
            else
            {
                var label = new ToolStripStatusLabel();
                if (item is BarStaticItem staticItem)
                {
                    label.TextAlign = staticItem.TextAlignment == StringAlignment.Far ? ContentAlignment.MiddleRight
                        : staticItem.TextAlignment == StringAlignment.Center ? ContentAlignment.MiddleCenter
                        : ContentAlignment.MiddleLeft;
                }

                label.Click += (s, e) => item.PerformClick();
                link = label;
            }

            link.Alignment = item.Alignment == BarItemLinkAlignment.Right ? ToolStripItemAlignment.Right : ToolStripItemAlignment.Left;
            item.AddLink(() =>
            {
                if (!(link is ToolStripProgressBar))
                {
                    link.Text = item.Caption;
                }

                link.Enabled = item.Enabled;
                link.Visible = item.IsVisible;
                FitFillItems();
            });
            Items.Add(link);
        }

        protected override void OnSizeChanged(System.EventArgs e)
        {
            base.OnSizeChanged(e);
            FitFillItems();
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
