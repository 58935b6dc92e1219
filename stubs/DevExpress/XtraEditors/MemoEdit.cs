// Stand-in for DevExpress.XtraEditors.MemoEdit (no registry serves DevExpress): a multi-line
// TextEdit with a vertical scroll bar.
using System.Windows.Forms;

namespace DevExpress.XtraEditors
{
    public class MemoEdit : TextEdit
    {
        /// <summary>True after the user changed the text (the caller resets it).</summary>
        public bool IsModified
        {
            get => Modified;
            set => Modified = value;
        }

        public DevExpress.LookAndFeel.UserLookAndFeel LookAndFeel { get; } = new DevExpress.LookAndFeel.UserLookAndFeel();

        /// <summary>Acts as a click of the button at the point: a left click puts the caret there.</summary>
        public void SendMouse(System.Drawing.Point point, MouseButtons button)
        {
            if (button == MouseButtons.Left)
            {
                Focus();
                SelectionStart = GetCharIndexFromPosition(point);
                SelectionLength = 0;
            }
        }

        public MemoEdit()
        {
            Multiline = true;
            AcceptsReturn = true;
            ScrollBars = ScrollBars.Vertical;
            WordWrap = true;
        }
    }
}
