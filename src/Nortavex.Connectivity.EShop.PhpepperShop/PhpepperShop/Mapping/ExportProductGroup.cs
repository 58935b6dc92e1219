/*
 * Writes the short text of a cached group item into a shop field, taking the item ID from a
 * configurable table column.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop.Mapping
{
    using System;
    using System.Collections.Generic;
    using System.Xml.Linq;
    using OblaTec.BW2Browser.Tools;

    public class ExportProductGroup: MappingItem
    {
        public string ShopProductGroup { get; private set; }

        public string PrimeName { get; private set; }

        public override void Load(XElement element)
        {
            ShopProductGroup = LoadOutArgument(element, "shopProductGroup", true);
            PrimeName = LoadInArgument(element, "primeProductGroup", true);;
        }

        public override IEnumerable<string> DestinationProperties
        {
            get { return new [] { ShopProductGroup }; }
        }

        public override void Execute(Table table, int index, IShopData data, ExecutionContext context)
        {
            // Convert.ToInt64 turns the cell into the cache ID, and a null cell becomes 0.
            var group = Convert.ToInt64(table.GetValue(index, PrimeName));
            data[ShopProductGroup] = Portal.Cache.GetItemTextShort(group);
        }
    }
}
