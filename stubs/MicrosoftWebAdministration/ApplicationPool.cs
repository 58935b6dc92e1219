// Stand-in for Microsoft.Web.Administration.ApplicationPool (no registry serves it): a pool's
// process model and attributes from applicationHost.config. No worker process runs here, so
// Stop only records the state.
using System.Xml.Linq;

namespace Microsoft.Web.Administration
{
    public sealed class ApplicationPool
    {
        internal ApplicationPool(XElement element)
        {
            ProcessModel = new ApplicationPoolProcessModel(element.Element("processModel"));
            Attributes = new ConfigurationAttributeCollection(element);
        }

        public ApplicationPoolProcessModel ProcessModel { get; }

        public ConfigurationAttributeCollection Attributes { get; }

        public ObjectState State { get; private set; } = ObjectState.Started;

        public ObjectState Stop()
        {
            State = ObjectState.Stopped;
            return State;
        }
    }
}
