/*
 * Exports one tier of a variant's scale prices as a quantity and price pair, with the tier chosen
 * by a 1-based step.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop.Mapping
{
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using System.Xml.Linq;
    using OblaTec.BW2Browser.Tools;
    using Nortavex.BW2Client.Extensions;
    using Nortavex.Diagnostics.Extensions;

    public class ExportScalePrice: MappingItem
    {
        public int Step { get; private set; }
        public string Quantity { get; private set; }
        public string Price { get; private set; }

        public override void Load(XElement element)
        {
            // int.Parse throws on a missing or non-integer step, so a bad mapping fails at load.
            // Step must be at least 1, because Execute reads ScalePrices[Step-1].
            Step = int.Parse(LoadInArgument(element, "step", true));
            Quantity = LoadOutArgument(element, "shopQuantity", true);
            Price = LoadOutArgument(element, "shopPrice", true);
        }

        public override IEnumerable<string> DestinationProperties
        {
            get { return new[] { Quantity, Price }; }
        }

        public override void Execute(Table table, int index, IShopData data, ExecutionContext context)
        {
            var calculator = context.GetValue<IPriceCalculator>();
            var productVariantId = Convert.ToInt64(table.GetValue(index, "ProductVariant_ID"));
            var price = calculator.GetPrice(productVariantId);
            // Step 2 with three tiers reads index 1; with only one tier, both fields are sent as
            // null.
            if(price.ScalePrices.Count >= Step) {
                data[Quantity] = price.ScalePrices[Step-1].Quantity.ToString(CultureInfo.InvariantCulture);
                data[Price] = price.ScalePrices[Step-1].Price.ToString(CultureInfo.InvariantCulture);
            }
            else {
                data[Quantity] = null;
                data[Price] = null;
            }
        }
    }
}
