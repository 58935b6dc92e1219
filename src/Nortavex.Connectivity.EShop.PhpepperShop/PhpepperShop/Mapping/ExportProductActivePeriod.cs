/*
 * Sets the shop's active-from and active-to timestamps from the variant's availability window and
 * the product and variant active flags. An inactive product or variant gets a window that has
 * already ended.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop.Mapping
{
    using System;
    using System.Collections.Generic;
    using System.Xml.Linq;
    using OblaTec.BW2Browser.Tools;

    public class ExportProductActivePeriod: MappingItem
    {
        public string ActiveFrom { get; private set; }

        public string ActiveTo { get; private set; }

        public override void Load(XElement element)
        {
            ActiveFrom = LoadOutArgument(element, "shopActiveFrom", true);
            ActiveTo = LoadOutArgument(element, "shopActiveTo", true);
        }

        public override IEnumerable<string> DestinationProperties
        {
            get { return new[] { ActiveFrom, ActiveTo }; }
        }

        public override void Execute(Table table, int index, IShopData data, ExecutionContext context)
        {
            var variantFrom = Convert.ToDateTime(table.GetValue(index, "ProductVariantShop_ActiveFrom"));
            var variantTo = Convert.ToDateTime(table.GetValue(index, "ProductVariantShop_ActiveUntil"));
            var productActive = Convert.ToBoolean(table.GetValue(index, "Product_Active"));
            var variantActive = Convert.ToBoolean(table.GetValue(index, "ProductVariant_Active"));
            
            if(productActive && variantActive) {
                // An unset start, meaning the default DateTime, is sent as null.
                data[ActiveFrom] = (variantFrom != default(DateTime)) ? variantFrom.ToString("yyyy-MM-dd HH:mm:ss") : null;
                // An end date is widened to the last minute of its day, so a window ending on day
                // D runs until D 23:59:00. With no end, a fixed far-future literal is used.
                data[ActiveTo] = (variantTo != default(DateTime)) ? variantTo.Date.AddDays(1).AddMinutes(-1).ToString("yyyy-MM-dd HH:mm:ss") : "2036-12-21 23:59:59";
                return;
            }
            // Both bounds become yesterday at midnight, which gives an empty window that lies in
            // the past.
            data[ActiveFrom] = DateTime.Today.AddDays(-1).ToString("yyyy-MM-dd HH:mm:ss");
            data[ActiveTo] = DateTime.Today.AddDays(-1).ToString("yyyy-MM-dd HH:mm:ss");
        }
    }
}
