// Stand-in for Microsoft.Web.Administration.Site (no registry serves it): one site element and
// its applications.
using System.Xml.Linq;

namespace Microsoft.Web.Administration
{
    public sealed class Site
    {
        internal Site(XElement element)
        {
            Applications = new ApplicationCollection(element);
        }

        public ApplicationCollection Applications { get; }
    }
}
