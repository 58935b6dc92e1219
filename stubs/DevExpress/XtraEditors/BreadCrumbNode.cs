// Stand-in for DevExpress.XtraEditors.BreadCrumbNode (no registry serves DevExpress): the type the parts name; its members follow their callers.
namespace DevExpress.XtraEditors
{
    public class BreadCrumbNode
    {
    }
}
