// Stand-in for DevExpress.XtraEditors.Behaviors.BreadCrumbEvents (no registry serves DevExpress):
// the designer component that attaches breadcrumb behaviour to editors; the stand-in breadcrumb
// editor raises its events itself, so the component only joins its container.
using System.ComponentModel;

namespace DevExpress.XtraEditors.Behaviors
{
    public class BreadCrumbEvents : Component
    {
        public BreadCrumbEvents()
        {
        }

        public BreadCrumbEvents(IContainer container)
        {
            container?.Add(this);
        }
    }
}
