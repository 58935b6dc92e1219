// Stand-in for Microsoft.Web.Administration.VirtualDirectoryCollection (no registry serves it):
// the virtualDirectory elements of an application, found by path.
using System.Linq;
using System.Xml.Linq;

namespace Microsoft.Web.Administration
{
    public sealed class VirtualDirectoryCollection
    {
        private readonly XElement application;

        internal VirtualDirectoryCollection(XElement application)
        {
            this.application = application;
        }

        /// <summary>The virtual directory with that path, or null.</summary>
        public VirtualDirectory this[string path]
        {
            get
            {
                var element = application.Elements("virtualDirectory").FirstOrDefault(e => (string)e.Attribute("path") == path);
                return element == null ? null : new VirtualDirectory(element);
            }
        }
    }
}
