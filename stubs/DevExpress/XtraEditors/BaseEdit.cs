// Stand-in for DevExpress.XtraEditors.BaseEdit (no registry serves DevExpress): the type the parts name; its members follow their callers.
namespace DevExpress.XtraEditors
{
    public class BaseEdit : System.Windows.Forms.Control
    {
    }
}
