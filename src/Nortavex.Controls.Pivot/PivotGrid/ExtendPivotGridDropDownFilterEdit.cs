/*
 * Drop-down filter editor for a field header. It forwards every argument to the base and only
 * swaps in ExtendPivotFilterPopupContainerEdit, which leads to the form with custom toolbar
 * images.
 */
using System.Windows.Forms;
using DevExpress.XtraPivotGrid.Data;
using DevExpress.XtraPivotGrid.FilterDropDown;

namespace Nortavex.Controls.Pivot.PivotGrid
{
    internal class ExtendPivotGridDropDownFilterEdit
        : PivotGridDropDownFilterEdit
    {
        public ExtendPivotGridDropDownFilterEdit(
            IPivotGridDropDownFilterEditOwner owner,
            Control parentControl,
            PivotGridViewInfoData data,
            PivotFieldItem field,
            System.Drawing.Rectangle bounds,
            bool deferUpdates)
            : base(owner, parentControl, data, field, bounds, deferUpdates)
        { }


        /// <summary>
        /// Receives the field's filter items and passes them unchanged to the new popup edit.
        /// </summary>
        protected override PivotFilterPopupContainerEdit
            CreateFilterPopupContainerEdit(
            PivotFilterItemsBase filterItems)
        {
            return new ExtendPivotFilterPopupContainerEdit(filterItems);
        }
    }
}
