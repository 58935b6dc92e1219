/*
 * Declares a shop field as a destination of the mapping without writing to it. Execute is empty,
 * so only DestinationProperties uses the configured name.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop.Mapping
{
    using System.Collections.Generic;
    using System.Xml.Linq;
    using Nortavex.Diagnostics.Extensions;
    using OblaTec.BW2Browser.Tools;

    public class ExportRemoveItem: MappingItem
    {
        public string ShopName { get; private set; }

        public override void Load(XElement element)
        {
            // The field name comes from LoadAttribute with Shop and name, as in ExportConstant.
            ShopName = LoadAttribute(element, "Shop", "name", true);
        }

        public override IEnumerable<string> DestinationProperties
        {
            get { return new[] { ShopName }; }
        }

        public override void Execute(Table table, int index, IShopData data, ExecutionContext context) {}
    }
}
