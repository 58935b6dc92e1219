// Stand-in for DevExpress.XtraEditors.FilterControl (no registry serves DevExpress): the type the parts name; its members follow their callers.
namespace DevExpress.XtraEditors
{
    public class FilterControl : System.Windows.Forms.Control
    {
    }
}
