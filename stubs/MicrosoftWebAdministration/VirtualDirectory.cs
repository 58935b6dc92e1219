// Stand-in for Microsoft.Web.Administration.VirtualDirectory (no registry serves it): the
// physicalPath attribute of a virtualDirectory element.
using System.Xml.Linq;

namespace Microsoft.Web.Administration
{
    public sealed class VirtualDirectory
    {
        private readonly XElement element;

        internal VirtualDirectory(XElement element)
        {
            this.element = element;
        }

        public string PhysicalPath
        {
            get => (string)element.Attribute("physicalPath");
            set => element.SetAttributeValue("physicalPath", value);
        }
    }
}
