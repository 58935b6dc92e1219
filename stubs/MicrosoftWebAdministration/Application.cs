// Stand-in for Microsoft.Web.Administration.Application (no registry serves it): one application
// element and its virtual directories.
using System.Xml.Linq;

namespace Microsoft.Web.Administration
{
    public sealed class Application
    {
        internal Application(XElement element)
        {
            VirtualDirectories = new VirtualDirectoryCollection(element);
        }

        public VirtualDirectoryCollection VirtualDirectories { get; }
    }
}
