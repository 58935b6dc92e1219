// Stand-in for Microsoft.Web.Administration.ConfigurationAttributeCollection (no registry serves
// it): the attributes of a configuration element, by name.
using System.Xml.Linq;

namespace Microsoft.Web.Administration
{
    public sealed class ConfigurationAttributeCollection
    {
        private readonly XElement element;

        internal ConfigurationAttributeCollection(XElement element)
        {
            this.element = element;
        }

        public ConfigurationAttribute this[string name] => new ConfigurationAttribute((string)element.Attribute(name));
    }
}
