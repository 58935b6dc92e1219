// Stand-in for DevExpress.XtraEditors.MemoEdit (no registry serves DevExpress): a multi-line
// TextEdit with a vertical scroll bar.
using System.Windows.Forms;

namespace DevExpress.XtraEditors
{
    public class MemoEdit : TextEdit
    {
        public MemoEdit()
        {
            Multiline = true;
            AcceptsReturn = true;
            ScrollBars = ScrollBars.Vertical;
            WordWrap = true;
        }
    }
}
