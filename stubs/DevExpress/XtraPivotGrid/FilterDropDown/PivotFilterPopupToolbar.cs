// Stand-in for DevExpress.XtraPivotGrid.FilterDropDown toolbar of the filter popup (no registry serves DevExpress): a WinForms ToolStrip
// with one button per FilterPopupToolbarButtons flag the grid enables.
using System.Collections.Generic;
using System.Windows.Forms;

namespace DevExpress.XtraPivotGrid.FilterDropDown
{
    public class PivotFilterPopupToolbar : ToolStrip
    {
        private readonly Dictionary<FilterPopupToolbarButtons, ToolStripButton> _buttons =
            new Dictionary<FilterPopupToolbarButtons, ToolStripButton>();

        public ToolStripButton this[FilterPopupToolbarButtons button]
        {
            get
            {
                if (!_buttons.TryGetValue(button, out var item))
                {
                    item = new ToolStripButton(button.ToString()) { DisplayStyle = ToolStripItemDisplayStyle.Image, ToolTipText = button.ToString(), CheckOnClick = true };
                    _buttons.Add(button, item);
                    Items.Add(item);
                }

                return item;
            }
        }
    }
}
