// Stand-in for Microsoft.Web.Administration.ApplicationPoolCollection (no registry serves it):
// the pools ("add" elements of applicationPools), found by name.
using System.Linq;
using System.Xml.Linq;

namespace Microsoft.Web.Administration
{
    public sealed class ApplicationPoolCollection
    {
        private readonly XElement pools;

        internal ApplicationPoolCollection(XElement pools)
        {
            this.pools = pools;
        }

        /// <summary>The pool of that name, or null.</summary>
        public ApplicationPool this[string name]
        {
            get
            {
                var element = pools?.Elements("add").FirstOrDefault(e => (string)e.Attribute("name") == name);
                return element == null ? null : new ApplicationPool(element);
            }
        }
    }
}
