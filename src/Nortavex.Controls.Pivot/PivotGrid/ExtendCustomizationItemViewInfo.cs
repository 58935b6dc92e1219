/*
 * Draws customization tree items. It first shades a light gray band behind any field that has
 * filter values, then lets the base draw the item on top.
 */
using System.Drawing;
using DevExpress.Utils.Drawing;
using DevExpress.XtraPivotGrid.Customization;
using DevExpress.XtraPivotGrid.Customization.ViewInfo;

namespace Nortavex.Controls.Pivot.PivotGrid
{
    internal class ExtendCustomizationItemViewInfo
        : CustomizationTreeItemViewInfo
    {
        public ExtendCustomizationItemViewInfo(
            PivotCustomizationTreeBox treeBox,
            IVisualCustomizationTreeItem node)
            : base(treeBox, node)
        { }

        public override void Paint(
            GraphicsCache cache,
            Rectangle bounds,
            bool hotTrack,
            bool selected,
            bool focused)
        {
            // Nodes without a field, such as folders, are skipped. The rest bounds are indented by
            // Level + 1, so a level 1 item is indented by 2 before the fill.
            if (Item.Field != null && Item.Field.FilterValuesCount > 0)
            {
                PivotCustomizationTreeRestBounds rect =
                    new PivotCustomizationTreeRestBounds(bounds);
                rect.Indent(Item.Level + 1);
                cache.FillRectangle(Brushes.LightGray, rect.Bounds);
            }

            base.Paint(cache, bounds, hotTrack, selected, focused);
        }
    }
}
