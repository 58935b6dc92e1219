// Stand-in for DevExpress.XtraEditors.BreadCrumbEdit (no registry serves DevExpress): the type the parts name; its members follow their callers.
namespace DevExpress.XtraEditors
{
    public class BreadCrumbEdit : System.Windows.Forms.Control
    {
    }
}
