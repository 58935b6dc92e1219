// Stand-in for DevExpress.XtraLayout.ItemCustomDrawEventArgs (no registry serves DevExpress): a
// layout item being painted; DefaultDraw paints its background as usual first.
using System;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.Utils.Drawing;

namespace DevExpress.XtraLayout
{
    /// <summary>
    /// DefaultDraw here only fills Bounds with the host's BackColor, and Handled is only stored; in
    /// DevExpress, DefaultDraw paints the item's usual look and a true Handled suppresses default
    /// painting.
    /// </summary>
    public class ItemCustomDrawEventArgs : EventArgs
    {
        private readonly Control host;

        internal ItemCustomDrawEventArgs(BaseLayoutItem item, Control host, Graphics graphics)
        {
            Item = item;
            this.host = host;
            Cache = new GraphicsCache(graphics);
            Bounds = host.ClientRectangle;
            ViewInfo = new LayoutItemViewInfo(Bounds);
        }

        public BaseLayoutItem Item { get; }

        public GraphicsCache Cache { get; }

        public Rectangle Bounds { get; }

        public LayoutItemViewInfo ViewInfo { get; }

        public bool Handled { get; set; }

        public void DefaultDraw()
        {
            using (var brush = new SolidBrush(host.BackColor))
            {
                Cache.Graphics.FillRectangle(brush, Bounds);
            }
        }
    }

    public delegate void ItemCustomDrawEventHandler(object sender, ItemCustomDrawEventArgs e);

    /// <summary>The painted parts of a layout item: its border.</summary>
    public class LayoutItemViewInfo
    {
        internal LayoutItemViewInfo(Rectangle bounds)
        {
            BorderInfo = new ObjectInfoArgs { Bounds = bounds };
        }

        public ObjectInfoArgs BorderInfo { get; }
    }
}
