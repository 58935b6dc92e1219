/*
 * Base for mappings that pair a shop field with a prime field, read from an XML element with Shop
 * and Prime name attributes and an optional Default child.
 */
using System.Xml.Linq;
using OblaTec.BW2Browser;

namespace Nortavex.Connectivity.EShop.PhpepperShop.Mapping
{
    public abstract class PropertyMapping : MappingItem
    {
        public string PrimeName { get; protected set; }
        public string ShopName { get; protected set; }
        public string DefaultValue { get; protected set; }

        public override void Load(XElement element)
        {
            ShopName = LoadAttribute(element, "Shop", "name", true);
            PrimeName = LoadAttribute(element, "Prime", "name", true);

            var defaultElement = element.Element("Default");
            // Without a Default element, DefaultValue stays null.
            if (defaultElement != null)
            {
                DefaultValue = defaultElement.Value;
            }
        }
    }
}
