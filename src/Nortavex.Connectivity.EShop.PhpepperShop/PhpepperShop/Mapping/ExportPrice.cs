/*
 * Writes a product variant's price using the IPriceCalculator found by type in the execution
 * context. When both special-offer fields are configured, the first special offer is exported with
 * its start and end; otherwise only the regular price is exported.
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

    public class ExportPrice: MappingItem
    {
        public string Price { get; private set; }
        public string Start { get; private set; }
        public string End { get; private set; }

        public override void Load(XElement element)
        {
            Price = LoadOutArgument(element, "shopPrice", true);
            Start = LoadOutArgument(element, "shopSpecialOfferStart", false);
            End = LoadOutArgument(element, "shopSpecialOfferEnd", false);
        }

        public override IEnumerable<string> DestinationProperties
        {
            get { return new[] { Price, Start, End }; }
        }

        public override void Execute(Table table, int index, IShopData data, ExecutionContext context)
        {
            // The calculator is found by its type, not by the PriceCalculator name, and must be in
            // the context.
            var calculator = context.GetValue<IPriceCalculator>();
            var productVariantId = Convert.ToInt64(table.GetValue(index, "ProductVariant_ID"));
            var price = calculator.GetPrice(productVariantId);
            // Configuring only one of the two offer fields falls through to the regular-price
            // branch.
            if(!string.IsNullOrEmpty(Start)
               && !string.IsNullOrEmpty(End)) {
                // All three fields are cleared first, so a variant without any offer sends nulls
                // instead of its regular price.
                data[Price] = null;
                data[Start] = null;
                data[End] = null;
                if(price.SpecialOffierPrice.Count > 0) {
                    // Only the first offer is used, and the invariant culture keeps "." as the
                    // decimal separator.
                    data[Price] = price.SpecialOffierPrice[0].Price.ToString(CultureInfo.InvariantCulture);
                    if(price.SpecialOffierPrice[0].Start != default(DateTime)) {
                        data[Start] = price.SpecialOffierPrice[0].Start.ToString("yyyy-MM-dd HH:mm:ss");
                    }
                    if(price.SpecialOffierPrice[0].End != default(DateTime)) {
                        // Only the date of the end is kept; the format string fixes its time at
                        // 23:59:00.
                        data[End] = price.SpecialOffierPrice[0].End.ToString("yyyy-MM-dd 23:59:00");
                    }
                }
            }
            else {
                data[Price] = price.Price.ToString(CultureInfo.InvariantCulture);
            }
        }
    }
}
