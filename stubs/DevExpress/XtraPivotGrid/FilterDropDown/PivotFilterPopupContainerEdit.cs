// Stand-in for DevExpress.XtraPivotGrid.FilterDropDown.PivotFilterPopupContainerEdit (no registry serves DevExpress): holds the filter
// values and opens the popup window made by CreateFilterPopupContainerForm.
using System.Drawing;
using System.Windows.Forms;
using DevExpress.XtraPivotGrid.Data;

namespace DevExpress.XtraPivotGrid.FilterDropDown
{
    public class PivotFilterPopupContainerEdit
    {
        public PivotFilterPopupContainerEdit(PivotFilterItemsBase filterItems)
        {
            FilterItems = filterItems;
        }

        public PivotFilterItemsBase FilterItems { get; }

        public void ShowPopup(Control owner, Rectangle bounds)
        {
            using (var form = CreateFilterPopupContainerForm())
            {
                if (owner != null)
                {
                    form.StartPosition = FormStartPosition.Manual;
                    form.Location = owner.PointToScreen(new Point(bounds.Left, bounds.Bottom));
                }

                // The filter popup opens as a modal dialog that applies the checks only on OK,
                // whereas DevExpress opens it as a drop-down.
                if (form.ShowDialog(owner) == DialogResult.OK)
                {
                    FilterItems.Apply();
                }
            }
        }

        protected virtual PivotFilterPopupContainerForm CreateFilterPopupContainerForm()
        {
            return new PivotFilterPopupContainerForm(this);
        }
    }
}
