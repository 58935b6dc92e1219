/*
 * Reads a tax code id from a configured source column on each row and exports that cached tax
 * code's percent to a single shop property. Load must run before Execute so the column and
 * property names are set.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop.Mapping
{
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using System.Xml.Linq;
    using OblaTec.BW2Browser.Tools;
    using Nortavex.BW2Client.Extensions;

    /// <summary>
    /// Exports the tax percent read from the cached tax code item.
    /// </summary>
    public class ExportTaxPercent: MappingItem
    {
        public string ShopTaxPercent { get; private set; }

        public string PrimeName { get; private set; }

        public override void Load(XElement element)
        {
            ShopTaxPercent = LoadOutArgument(element, "shopTaxPercent", true);
            PrimeName = LoadInArgument(element, "primeTaxCode", true);
        }

        public override IEnumerable<string> DestinationProperties
        {
            get { return new[] { ShopTaxPercent }; }
        }

        public override void Execute(Table table, int index, IShopData data, ExecutionContext context)
        {
            // A null source value converts to zero, which is still looked up in the cache like any
            // other id.
            long taxId = Convert.ToInt64(table.GetValue(index, PrimeName));
            // Invariant culture keeps the decimal point for the shop, e.g. 7.7.
            data[ShopTaxPercent] = Portal.Cache.GetItemDecimal(taxId, "[{Taxcode_Percent}]").ToString(CultureInfo.InvariantCulture);
        }
    }
}
