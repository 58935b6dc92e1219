// Stand-in for DevExpress.XtraEditors.XtraScrollableControl (no registry serves DevExpress): a
// WinForms ScrollableControl; AddControl puts a control inside it.
using System.Windows.Forms;

namespace DevExpress.XtraEditors
{
    public class XtraScrollableControl : ScrollableControl
    {
        public void AddControl(Control control)
        {
            Controls.Add(control);
        }
    }
}
