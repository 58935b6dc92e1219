/*
 * Filter popup editor whose only change is creating ExtendPivotFilterPopupContainerForm, which
 * supplies the custom toolbar images.
 */
using DevExpress.XtraPivotGrid.Data;
using DevExpress.XtraPivotGrid.FilterDropDown;

namespace Nortavex.Controls.Pivot.PivotGrid
{
    internal class ExtendPivotFilterPopupContainerEdit
        : PivotFilterPopupContainerEdit
    {
        public ExtendPivotFilterPopupContainerEdit(
            PivotFilterItemsBase filterItems)
            : base(filterItems)
        { }

        /// <summary>
        /// Passes itself as the owner edit of the new form.
        /// </summary>
        protected override PivotFilterPopupContainerForm
            CreateFilterPopupContainerForm()
        {
            return new ExtendPivotFilterPopupContainerForm(this);
        }
    }
}
