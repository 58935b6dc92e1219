// Stand-in for DevExpress.XtraPivotGrid.Customization.ViewInfo.CustomizationItemViewInfo (no registry serves DevExpress): paints one row of the
// field list.
using System.Drawing;
using DevExpress.Utils.Drawing;

namespace DevExpress.XtraPivotGrid.Customization.ViewInfo
{
    public abstract class CustomizationItemViewInfo
    {
        public abstract void Paint(GraphicsCache cache, Rectangle bounds, bool hotTrack, bool selected, bool focused);
    }
}
