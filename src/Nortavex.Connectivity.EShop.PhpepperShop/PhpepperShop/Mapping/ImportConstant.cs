/*
 * Writes a constant from the mapping into a named property of the imported business item and
 * ignores the shop data.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop.Mapping
{
    using System.Xml.Linq;
    using OblaTec.BW2Browser.BusinessObjects;

    public class ImportConstant: ImportProperty
    {
        public string Value { get; private set; }

        public override void Load(XElement element)
        {
            PrimeName = LoadAttribute(element, "Prime", "name", true);
            // As in ExportConstant, a Constant child takes precedence over a Value child, and with
            // neither the constant is null.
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

        public override void Execute(BusinessItem bi, IShopData data, ExecutionContext context)
        {
            SetValue(bi, Value, PrimeName);
        }
    }
}
