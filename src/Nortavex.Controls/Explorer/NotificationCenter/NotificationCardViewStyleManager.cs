/*
 * Styles a DevExpress LayoutView as a notification card list with automatic scrollbars, a fixed
 * background and separator colour, 8-pixel gaps between cards, and custom card painting.
 * ApplyStyle hooks a CustomDrawCardBackground handler that reads the border colour field on every
 * paint. Because of that, SetBorderColor only changes the field, and cards pick up the new colour
 * on their next paint without ApplyStyle running again.
 */
using DevExpress.XtraEditors;
using DevExpress.XtraGrid.Views.Layout;
using DevExpress.XtraGrid.Views.Layout.Events;
using System.Drawing;
using System.Linq;
using Nortavex.Controls.Style;

namespace Nortavex.Controls.Explorer.NotificationCenter
{
    internal class NotificationCardViewStyleManager : ViewStyleManager<LayoutView>, INotificationCardViewStyleManager
    {
        private readonly Color cardBackColor = Color.FromArgb(255, 255, 255);
        private readonly Color selectedCardBackColor = Color.FromArgb(180, 198, 215);
        private readonly Color backColor = Color.FromArgb(100, 118, 135);
        private readonly int cardVerticalInterval = 8;
        /// <summary>
        /// Red until SetBorderColor replaces it.
        /// </summary>
        private Color borderColor = Color.Red;

        public override void ApplyStyle(LayoutView view)
        {
            view.OptionsBehavior.ScrollVisibility = DevExpress.XtraGrid.Views.Base.ScrollVisibility.Auto;
            view.Appearance.ViewBackground.BackColor = backColor;
            view.Appearance.ViewBackground.Options.UseBackColor = true;
            view.Appearance.SeparatorLine.BackColor = backColor;
            view.Appearance.SeparatorLine.Options.UseBackColor = true;

            view.CardVertInterval = cardVerticalInterval;

            // Each ApplyStyle call adds one more handler to the view; the lambda captures the view
            // so it can query the selection.
            view.CustomDrawCardBackground += (s, e)
                => {

                    // The fill below is inset by 1 pixel on each side, so it paints over the inner
                    // part of this 3.5-pixel border.
                    using (Pen borderPen = new Pen (borderColor, 3.5f))
                    e.Cache.DrawRectangle(borderPen, e.Bounds);
                    // The selection tint applies only in multi-select mode and only to rows
                    // returned by GetSelectedRows; every other card gets the plain white fill.
                    using (var backgroundBrush = new SolidBrush (view.IsMultiSelect && view.GetSelectedRows().Contains (e.RowHandle) ? selectedCardBackColor : cardBackColor))
                    e.Cache.FillRectangle(backgroundBrush, Rectangle.Inflate(e.Bounds, - 1, - 1));
                    // Marks the background as painted, so the grid skips its own card background
                    // drawing.
                    e.Handled = true;
                };
        }

        public void SetBorderColor(Color value)
        {
            borderColor = value;
        }
    }
}
