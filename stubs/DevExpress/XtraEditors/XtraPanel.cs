// Stand-in for DevExpress.XtraEditors.XtraPanel (no registry serves DevExpress): a WinForms Panel.
using System.Windows.Forms;

namespace DevExpress.XtraEditors
{
    public class XtraPanel : Panel
    {
    }
}
