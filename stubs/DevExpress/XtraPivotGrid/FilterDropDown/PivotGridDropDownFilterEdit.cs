// Stand-in for DevExpress.XtraPivotGrid.FilterDropDown.PivotGridDropDownFilterEdit (no registry serves DevExpress): the filter editor
// of a field header; Show opens the popup made by CreateFilterPopupContainerEdit.
using System.Drawing;
using System.Windows.Forms;
using DevExpress.XtraPivotGrid.Data;

namespace DevExpress.XtraPivotGrid.FilterDropDown
{
    public class PivotGridDropDownFilterEdit
    {
        public PivotGridDropDownFilterEdit(
            IPivotGridDropDownFilterEditOwner owner,
            Control parentControl,
            PivotGridViewInfoData data,
            PivotFieldItem field,
            Rectangle bounds,
            bool deferUpdates)
        {
            Owner = owner;
            ParentControl = parentControl;
            Data = data;
            Field = field;
            Bounds = bounds;
            DeferUpdates = deferUpdates;
        }

        public IPivotGridDropDownFilterEditOwner Owner { get; }

        public Control ParentControl { get; }

        public PivotGridViewInfoData Data { get; }

        public PivotFieldItem Field { get; }

        public Rectangle Bounds { get; }

        public bool DeferUpdates { get; }

        public void Show()
        {
            var edit = CreateFilterPopupContainerEdit(new PivotFilterItemsBase(Data, Field));
            edit.ShowPopup(ParentControl, Bounds);
        }

        protected virtual PivotFilterPopupContainerEdit CreateFilterPopupContainerEdit(PivotFilterItemsBase filterItems)
        {
            return new PivotFilterPopupContainerEdit(filterItems);
        }
    }
}
