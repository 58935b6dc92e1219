// Stand-in for DevExpress.XtraPivotGrid.ViewInfo.PivotHeaderViewInfo (no registry serves DevExpress): a field header whose filter
// button opens the editor made by CreateDropDownRegularFilterEdit.
using System.Drawing;
using System.Windows.Forms;
using DevExpress.XtraPivotGrid.Data;
using DevExpress.XtraPivotGrid.FilterDropDown;

namespace DevExpress.XtraPivotGrid.ViewInfo
{
    public class PivotHeaderViewInfo : PivotHeaderViewInfoBase, IPivotGridDropDownFilterEditOwner
    {
        public PivotHeaderViewInfo(PivotGridViewInfo viewInfo, PivotFieldItem field)
            : this(viewInfo, field, true)
        {
        }

        protected PivotHeaderViewInfo(PivotGridViewInfo viewInfo, PivotFieldItem field, bool initialize)
            : base(viewInfo, field)
        {
        }

        public override void ShowFilterPopup(Control owner, Rectangle bounds)
        {
            var edit = CreateDropDownRegularFilterEdit(owner, ViewInfo.Data, Field, bounds, false);
            edit.Show();
        }

        protected virtual PivotGridDropDownFilterEdit CreateDropDownRegularFilterEdit(
            Control controlOwner,
            PivotGridViewInfoData data,
            PivotFieldItem originalField,
            Rectangle bounds,
            bool deferUpdates)
        {
            return new PivotGridDropDownFilterEdit(this, controlOwner, data, originalField, bounds, deferUpdates);
        }
    }
}
