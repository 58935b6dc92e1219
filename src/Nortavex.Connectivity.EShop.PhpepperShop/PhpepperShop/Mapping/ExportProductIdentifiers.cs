/*
 * Writes the identifier string that the ProductIdentifiers object in the execution context holds
 * for the row's product.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop.Mapping
{
    using System;
    using System.Collections.Generic;
    using System.Xml.Linq;
    using OblaTec.BW2Browser.Tools;

    public class ExportProductIdentifiers: MappingItem
    {
        public string ShopName { get; private set; }

        public override void Load(XElement element)
        {
            ShopName = LoadOutArgument(element, "shopName", true);
        }

        public override IEnumerable<string> DestinationProperties
        {
            get { return new[] { ShopName }; }
        }

        public override void Execute(Table table, int index, IShopData data, ExecutionContext context)
        {
            var productId = Convert.ToInt64(table.GetValue(index, "Product_ID"));
            // Only Product_ID is passed, so all variant rows of one product ask for the same
            // product. The ProductIdentifiers instance is found by type and must be in the
            // context.
            data[ShopName] = context.GetValue<ProductIdentifiers>().GetIdentifiers(productId);
        }
    }
}
