/*
 * Header view info for one field. When a regular filter drop-down is needed, it creates
 * ExtendPivotGridDropDownFilterEdit with itself as owner, so the field's filter popup uses the
 * custom form.
 */
using System.Drawing;
using System.Windows.Forms;
using DevExpress.XtraPivotGrid.Data;
using DevExpress.XtraPivotGrid.FilterDropDown;
using DevExpress.XtraPivotGrid.ViewInfo;

namespace Nortavex.Controls.Pivot.PivotGrid
{
    internal class ExtendPivotHeaderViewInfo
        : PivotHeaderViewInfo
    {
        public ExtendPivotHeaderViewInfo(
            PivotGridViewInfo viewInfo,
            PivotFieldItem field)
            : base(viewInfo, field)
        { }

        /// <summary>
        /// Exposes the base constructor's initialize flag for derived classes.
        /// ExtendPivotHeadersViewInfo calls the public constructor instead.
        /// </summary>
        protected ExtendPivotHeaderViewInfo(
            PivotGridViewInfo viewInfo,
            PivotFieldItem field,
            bool initialize)
            : base(viewInfo, field, initialize)
        { }


        /// <summary>
        /// All arguments are forwarded as given, and this header acts as the edit's owner.
        /// </summary>
        protected override PivotGridDropDownFilterEdit
            CreateDropDownRegularFilterEdit(
            Control controlOwner,
            PivotGridViewInfoData data,
            PivotFieldItem originalField,
            Rectangle bounds,
            bool deferUpdates)
        {
            return new ExtendPivotGridDropDownFilterEdit(
                this,
                controlOwner,
                data,
                originalField,
                bounds,
                deferUpdates);
        }
    }
}
