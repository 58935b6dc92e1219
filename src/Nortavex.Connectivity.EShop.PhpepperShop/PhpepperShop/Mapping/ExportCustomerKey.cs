/*
 * Writes an account or contact key back to the shop without the prefix the import side adds. It
 * reads the fixed column AccountOrContactShopKey.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop.Mapping
{
    using System.Collections.Generic;
    using System.Xml.Linq;
    using OblaTec.BW2Browser.Tools;

    public class ExportCustomerKey: MappingItem
    {
        public string ShopName { get; private set; }

        public string KeyPrefix { get; protected set; }

        public override void Load(XElement element)
        {
            ShopName = LoadOutArgument(element, "shopName", true);
            KeyPrefix = LoadInArgument(element, "keyPrefix", false);
            // A missing or empty keyPrefix falls back to the same default literal that ImportKey
            // uses.
            if(string.IsNullOrEmpty(KeyPrefix)) {
                KeyPrefix = "PepperEShop_";
            }
        }

        public override IEnumerable<string> DestinationProperties
        {
            get { return new [] { ShopName }; }
        }

        public override void Execute(Table table, int index, IShopData data, ExecutionContext context)
        {
            string key = table.GetValueAsString(index, "AccountOrContactShopKey");
            // Replace removes every occurrence of the prefix, not only a leading one; with prefix
            // "P_", "P_17" becomes "17".
            key = key.Replace(KeyPrefix, string.Empty);
            data[ShopName] = key;
        }
    }
}
