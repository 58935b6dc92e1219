/*
 * Copies one table column into a shop field after converting its text to HTML. It reuses the
 * argument names and destination of ExportProperty and replaces only the value formatting.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop.Mapping
{
    using System;
    using System.Xml.Linq;
    using OblaTec.BW2Browser.Tools;
    using Nortavex.BW2Client.Extensions;
    using Nortavex.Controls;
    using Nortavex.Diagnostics.Extensions;

    public class ExportAsHtml:ExportProperty
    {
        public override void Load(XElement element)
        {
            PrimeName = LoadInArgument(element, "primeName", true);
            ShopName = LoadOutArgument(element, "shopName", true);
        }

        public override void Execute(Table table, int index, IShopData data, ExecutionContext context)
        {
            // Convert.ToString runs before formatting, so numbers and dates reach the HTML
            // converter as plain text.
            var value = Convert.ToString(table.GetValue(index, PrimeName));
            SetValue(value, data);
        }

        protected void SetValue(string value, IShopData data)
        {
            if(value != null) {
                var html = Nortavex.Controls.FormattedTextConverter.ConvertToHtml(value, null, true);
                data[ShopName] = html;
            }
            else {
                data[ShopName] = null;
            }
        }
    }
}
