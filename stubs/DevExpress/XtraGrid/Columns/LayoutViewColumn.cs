// Stand-in for DevExpress.XtraGrid.Columns.LayoutViewColumn (no registry serves DevExpress):
// a field of the cards of a LayoutView, with the layout item that places it on the card.
using DevExpress.XtraGrid.Views.Base;
using DevExpress.XtraGrid.Views.Layout;

namespace DevExpress.XtraGrid.Columns
{
    public class LayoutViewColumn : GridColumn
    {
        public LayoutViewColumn()
        {
            LayoutViewField = new LayoutViewField { Column = this };
        }

        public LayoutViewField LayoutViewField { get; }

        public ShowButtonModeEnum ShowButtonMode { get; set; }
    }
}
