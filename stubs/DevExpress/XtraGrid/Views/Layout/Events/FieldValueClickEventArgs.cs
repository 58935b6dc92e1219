// Stand-in for DevExpress.XtraGrid.Views.Layout.Events.FieldValueClickEventArgs (no registry serves
// DevExpress): a click on a field of a card, with the card's row handle, the column and its value.
using System.Drawing;
using System.Windows.Forms;
using DevExpress.XtraGrid.Columns;

namespace DevExpress.XtraGrid.Views.Layout.Events
{
    public class FieldValueClickEventArgs : MouseEventArgs
    {
        public FieldValueClickEventArgs(int rowHandle, GridColumn column, object value, MouseButtons button, int clicks, Point location)
            : base(button, clicks, location.X, location.Y, 0)
        {
            RowHandle = rowHandle;
            Column = column;
            Value = value;
        }

        public int RowHandle { get; }

        public GridColumn Column { get; }

        public object Value { get; }
    }

    public delegate void FieldValueClickEventHandler(object sender, FieldValueClickEventArgs e);
}
