// Stand-in for DevExpress.XtraEditors.BreadCrumbNodeCollection (no registry serves DevExpress): the type the parts name; its members follow their callers.
namespace DevExpress.XtraEditors
{
    public class BreadCrumbNodeCollection : System.Collections.ObjectModel.Collection<BreadCrumbNode>
    {
    }
}
