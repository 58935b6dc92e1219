// Stand-in for DevExpress.XtraEditors.XtraForm (no registry serves DevExpress): a WinForms Form.
using System.Windows.Forms;

namespace DevExpress.XtraEditors
{
    public class XtraForm : Form
    {
    }
}
