// Stand-in for DevExpress.XtraEditors.BreadCrumbShowUserActionMenuEventArgs (no registry serves DevExpress): the type the parts name; its members follow their callers.
namespace DevExpress.XtraEditors
{
    public class BreadCrumbShowUserActionMenuEventArgs : System.EventArgs
    {
    }
}
