// Stand-in for Microsoft.Web.Administration.SiteCollection (no registry serves it): the site
// elements of applicationHost.config, found by name.
using System.Linq;
using System.Xml.Linq;

namespace Microsoft.Web.Administration
{
    public sealed class SiteCollection
    {
        private readonly XElement sites;

        internal SiteCollection(XElement sites)
        {
            this.sites = sites;
        }

        /// <summary>The site of that name, or null.</summary>
        public Site this[string name]
        {
            get
            {
                var element = sites?.Elements("site").FirstOrDefault(e => (string)e.Attribute("name") == name);
                return element == null ? null : new Site(element);
            }
        }
    }
}
