// Stand-in for DevExpress.XtraGrid.Views.Layout.LayoutViewField (no registry serves DevExpress):
// the layout item that places a field on the cards of a LayoutView.
using DevExpress.XtraLayout;

namespace DevExpress.XtraGrid.Views.Layout
{
    public class LayoutViewField : LayoutControlItem
    {
        /// <summary>The width the field's editor asks for on the card.</summary>
        public int EditorPreferredWidth { get; set; }

        /// <summary>The column whose values the field shows.</summary>
        public DevExpress.XtraGrid.Columns.GridColumn Column { get; internal set; }

        public string FieldName => Column?.FieldName;
    }
}
