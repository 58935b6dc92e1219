/*
 * Writes the display text of a cached item into a shop field, where the item is referenced by an
 * ID column of the row. Load requires the source column name to end in "_ID". Execute writes an
 * empty string for a zero or uncached ID, and otherwise the cache text in the configured format.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop.Mapping
{
    using System;
    using System.Collections.Generic;
    using System.Xml.Linq;
    using Nortavex.Diagnostics.Extensions;
    using OblaTec.BW2Browser.Tools;
    public class ExportCacheItemText:MappingItem
    {
        public string ShopName { get; private set; }
        public string PrimeName { get; private set; }
        public string Format { get; private set; }

        public override void Load(XElement element)
        {
            ShopName = LoadOutArgument(element, "shopName", true);
            PrimeName = LoadInArgument(element, "primeName", true);
            Format = LoadInArgument(element, "format", true);
            // The check runs at load time, so a misconfigured mapping fails before any row is
            // exported.
            if(!PrimeName.EndsWith("_ID")) {
                throw new ArgumentException("Cache item text conversion should refer to an ID property in Prime: " + PrimeName);
            }
        }

        public override IEnumerable<string> DestinationProperties
        {
            get { return new [] { ShopName }; }
        }

        public override void Execute(Table table, int index, IShopData data, ExecutionContext context)
        {
            long id = Convert.ToInt64(table.GetValue(index, PrimeName));
            if(id == 0L) {
                data[ShopName] = string.Empty;
                return;
            }
            // An uncached ID is logged as a warning instead of failing the row.
            if(!Portal.Cache.CacheExists(id)){
                ts.Warning1(string.Format("Property {0} mapped onto {1} with value {2} is not cached", PrimeName, ShopName, id));
                data[ShopName] = string.Empty;
                return;
            }
            data[ShopName] = Portal.Cache.GetItemText(id, Format);
        }
    }
}
