// Stand-in for DevExpress.XtraEditors.Behaviors.BreadCrumbEvents (no registry serves DevExpress): the type the parts name; its members follow their callers.
namespace DevExpress.XtraEditors.Behaviors
{
    public class BreadCrumbEvents
    {
    }
}
