// Stand-in for DevExpress.XtraBars.PopupControlContainer (no registry serves DevExpress): a panel
// shown as the drop-down of a bar button; BeforePopup may keep it closed.
using System.ComponentModel;
using System.Windows.Forms;

namespace DevExpress.XtraBars
{
    public class PopupControlContainer : Panel
    {
        public event CancelEventHandler BeforePopup;

        /// <summary>Opens the panel under the given tool strip item unless BeforePopup cancels.</summary>
        internal void ShowPopup(ToolStripItem owner)
        {
            var e = new CancelEventArgs();
            BeforePopup?.Invoke(this, e);
            if (e.Cancel || owner.Owner == null)
            {
                return;
            }

            var dropDown = new ToolStripDropDown { Padding = Padding.Empty };
            dropDown.Items.Add(new ToolStripControlHost(this) { AutoSize = false, Size = Size });
            dropDown.Show(owner.Owner, owner.Bounds.Left, owner.Bounds.Bottom);
        }
    }
}
