// Stand-in for Microsoft.Web.Administration.ApplicationCollection (no registry serves it): the
// application elements of a site, found by path ("/name").
using System.Linq;
using System.Xml.Linq;

namespace Microsoft.Web.Administration
{
    public sealed class ApplicationCollection
    {
        private readonly XElement site;

        internal ApplicationCollection(XElement site)
        {
            this.site = site;
        }

        /// <summary>The application with that path, or null.</summary>
        public Application this[string path]
        {
            get
            {
                var element = site.Elements("application").FirstOrDefault(e => (string)e.Attribute("path") == path);
                return element == null ? null : new Application(element);
            }
        }
    }
}
