/*
 * Paints every card of a layout view with the skin's grid background colour. The handler lets the
 * default card drawing run first, then fills the card bounds shrunk by one pixel on each side, so
 * a one-pixel rim of the default drawing stays around the fill.
 */
namespace Nortavex.Controls.Style
{
    using DevExpress.XtraEditors;
    using DevExpress.XtraGrid.Views.Layout.Events;
    using DevExpress.XtraGrid.Views.Layout;
    using System.Drawing;

    class CardStyleManager : ViewStyleManager<LayoutView>
    {
        public override void ApplyStyle(LayoutView view)
        {
            view.CustomDrawCardBackground += (s, e) =>
                {
                    e.DefaultDraw();
                    using (var brush = new SolidBrush(base.Skin.ControlSkin.GridBackBrushColor))
                    {
                        e.Cache.FillRectangle(brush, Rectangle.Inflate(e.Bounds, -1, -1));
                    }
                };
        }
    }
}
