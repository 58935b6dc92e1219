// Stand-in for DevExpress.XtraGrid.Views.Layout.LayoutViewColumn (no registry serves DevExpress):
// a field of the cards of a LayoutView, with the layout item that places it on the card.
using DevExpress.XtraGrid.Columns;

namespace DevExpress.XtraGrid.Views.Layout
{
    public class LayoutViewColumn : GridColumn
    {
        public LayoutViewField LayoutViewField { get; } = new LayoutViewField();

        public ShowButtonModeEnum ShowButtonMode { get; set; }
    }

    public enum ShowButtonModeEnum
    {
        Default,
        ShowAlways,
        ShowForFocusedRecord,
        ShowOnlyInEditor,
        ShowForFocusedCard,
    }
}
