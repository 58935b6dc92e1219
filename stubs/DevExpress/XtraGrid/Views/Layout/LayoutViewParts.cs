// Stand-in for the card template, hit test and event arguments of
// DevExpress.XtraGrid.Views.Layout.LayoutView (no registry serves DevExpress).
using System;
using System.Drawing;
using DevExpress.Utils.Drawing;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraLayout;

namespace DevExpress.XtraGrid.Views.Layout
{
    /// <summary>The layout group every card of a LayoutView follows.</summary>
    public class LayoutViewCard : LayoutControlGroup
    {
    }
}

namespace DevExpress.XtraGrid.Views.Layout.ViewInfo
{
    public enum LayoutViewHitTest
    {
        None,
        CardCaption,
        FieldValue,
    }

    public class LayoutViewHitInfo
    {
        public LayoutViewHitTest HitTest { get; set; }

        public int RowHandle { get; set; } = int.MinValue;

        public GridColumn Column { get; set; }

        public LayoutViewField HitField => (Column as LayoutViewColumn)?.LayoutViewField;

        public bool InCard => RowHandle >= 0;

        public bool InCardCaption => HitTest == LayoutViewHitTest.CardCaption;

        public bool InFieldValue => HitTest == LayoutViewHitTest.FieldValue;

        /// <summary>The view that was hit.</summary>
        public LayoutView View { get; set; }

        /// <summary>The point that was tested, in the grid's coordinates.</summary>
        public Point HitPoint { get; set; }
    }
}

namespace DevExpress.XtraGrid.Views.Layout
{

    public class LayoutViewCardCaptionImageEventArgs : EventArgs
    {
        public LayoutViewCardCaptionImageEventArgs(int rowHandle)
        {
            RowHandle = rowHandle;
        }

        public int RowHandle { get; }

        public Image Image { get; set; }
    }

    public delegate void LayoutViewCardCaptionImageEventHandler(object sender, LayoutViewCardCaptionImageEventArgs e);
}

namespace DevExpress.XtraGrid.Views.Base
{
    /// <summary>A row (card) being painted; a handler that paints it sets Handled.</summary>
    public class RowObjectCustomDrawEventArgs : EventArgs
    {
        public RowObjectCustomDrawEventArgs(GraphicsCache cache, Rectangle bounds, int rowHandle)
        {
            Cache = cache;
            Bounds = bounds;
            RowHandle = rowHandle;
        }

        public GraphicsCache Cache { get; }

        public Graphics Graphics => Cache.Graphics;

        public Rectangle Bounds { get; }

        public int RowHandle { get; }

        public bool Handled { get; set; }

        /// <summary>Paints the card's background as usual.</summary>
        public void DefaultDraw()
        {
            using (var brush = new SolidBrush(System.Drawing.SystemColors.Window))
            {
                Graphics.FillRectangle(brush, Bounds);
            }

            Handled = true;
        }
    }

    public delegate void RowObjectCustomDrawEventHandler(object sender, RowObjectCustomDrawEventArgs e);
}
