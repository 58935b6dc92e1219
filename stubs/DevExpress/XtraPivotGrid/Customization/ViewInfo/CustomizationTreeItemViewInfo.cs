// Stand-in for DevExpress.XtraPivotGrid.Customization.ViewInfo.CustomizationTreeItemViewInfo (no registry serves DevExpress): paints a field list tree
// row: the caption, indented by level, highlighted when selected.
using System.Drawing;
using System.Windows.Forms;
using DevExpress.Utils.Drawing;

namespace DevExpress.XtraPivotGrid.Customization.ViewInfo
{
    public class CustomizationTreeItemViewInfo : CustomizationItemViewInfo
    {
        public CustomizationTreeItemViewInfo(PivotCustomizationTreeBox treeBox, IVisualCustomizationTreeItem node)
        {
            TreeBox = treeBox;
            Item = node;
        }

        public PivotCustomizationTreeBox TreeBox { get; }

        public IVisualCustomizationTreeItem Item { get; }

        public override void Paint(GraphicsCache cache, Rectangle bounds, bool hotTrack, bool selected, bool focused)
        {
            var rest = new PivotCustomizationTreeRestBounds(bounds);
            rest.Indent(Item.Level + 1);
            if (selected)
            {
                cache.FillRectangle(SystemBrushes.Highlight, rest.Bounds);
            }

            TextRenderer.DrawText(cache.Graphics, Item.Caption, TreeBox.Font, rest.Bounds,
                selected ? SystemColors.HighlightText : SystemColors.ControlText, TextFormatFlags.VerticalCenter | TextFormatFlags.Left);
        }
    }
}
