// Stand-in for DevExpress.XtraPivotGrid.ViewInfo.PivotHeaderViewInfoBase (no registry serves DevExpress): the header of one field.
using System.Drawing;
using System.Windows.Forms;
using DevExpress.XtraPivotGrid.Data;

namespace DevExpress.XtraPivotGrid.ViewInfo
{
    public abstract class PivotHeaderViewInfoBase
    {
        protected PivotHeaderViewInfoBase(PivotGridViewInfo viewInfo, PivotFieldItem field)
        {
            ViewInfo = viewInfo;
            Field = field;
        }

        public PivotGridViewInfo ViewInfo { get; }

        public PivotFieldItem Field { get; }

        /// <summary>Opens the field's filter popup below the given bounds.</summary>
        public abstract void ShowFilterPopup(Control owner, Rectangle bounds);
    }
}
