// Stand-in for DevExpress.XtraTreeList.RowCellClickEventArgs (no registry serves DevExpress): a
// mouse click on a tree list node, with the node and its column.
using System.Windows.Forms;
using DevExpress.XtraTreeList.Columns;
using DevExpress.XtraTreeList.Nodes;

namespace DevExpress.XtraTreeList
{
    public class RowCellClickEventArgs : MouseEventArgs
    {
        public RowCellClickEventArgs(MouseEventArgs e, TreeListNode node, TreeListColumn column)
            : base(e.Button, e.Clicks, e.X, e.Y, e.Delta)
        {
            Node = node;
            Column = column;
        }

        public TreeListNode Node { get; }

        public TreeListColumn Column { get; }
    }
}
