// Stand-in for DevExpress.XtraGrid.Views.Layout.Events.CardClickEventArgs (no registry serves
// DevExpress): a click on a card of a LayoutView.
using System.Drawing;
using System.Windows.Forms;

namespace DevExpress.XtraGrid.Views.Layout.Events
{
    public class CardClickEventArgs : MouseEventArgs
    {
        public CardClickEventArgs(int rowHandle, MouseButtons button, int clicks, Point location)
            : base(button, clicks, location.X, location.Y, 0)
        {
            RowHandle = rowHandle;
        }

        public int RowHandle { get; }
    }

    public delegate void CardClickEventHandler(object sender, CardClickEventArgs e);
}
