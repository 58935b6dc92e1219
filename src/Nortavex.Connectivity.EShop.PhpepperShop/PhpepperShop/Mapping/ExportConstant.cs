/*
 * Writes the same constant into one shop field for every exported row; Load reads it once from the
 * XML element.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop.Mapping
{
    using System.Collections.Generic;
    using System.Xml.Linq;
    using OblaTec.BW2Browser.Tools;
    using Nortavex.BW2Client.Extensions;
    using Nortavex.Diagnostics.Extensions;
    public class ExportConstant: MappingItem
    {
        public string ShopName { get; private set; }
        public string Value { get; private set; }

        public override void Load(XElement element)
        {
            ShopName = LoadAttribute(element, "Shop", "name", true);
            // A Constant child wins over a Value child. With neither, Value stays null and Execute
            // writes null to the field.
            var constant = element.Element("Constant");
            if(constant != null) {
                Value = constant.Value;
            }
            else {
                constant = element.Element("Value");
                if(constant != null) {
                    Value = constant.Value;
                }
            }
        }

        public override IEnumerable<string> DestinationProperties
        {
            get { return new [] { ShopName }; }
        }

        public override void Execute(Table table, int index, IShopData data, ExecutionContext context)
        {
            // The row and the context are ignored.
            data[ShopName] = Value;
        }
    }
}
