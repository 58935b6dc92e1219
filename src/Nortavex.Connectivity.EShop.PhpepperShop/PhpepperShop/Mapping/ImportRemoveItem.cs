/*
 * Lists a business-item property as a mapping destination without touching it. Both Execute
 * overloads are empty, so only DestinationProperties uses the configured name.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop.Mapping
{
    using System.Collections.Generic;
    using System.Xml.Linq;
    using Nortavex.Diagnostics.Extensions;
    using OblaTec.BW2Browser.BusinessObjects;
    using OblaTec.BW2Browser.Tools;

    public class ImportRemoveItem: MappingItem
    {
        public string PrimeName { get; private set; }

        public override void Load(XElement element)
        {
            // The name comes from LoadAttribute with Prime and name, the import counterpart of
            // ExportRemoveItem.
            PrimeName = LoadAttribute(element, "Prime", "name", true);
        }

        public override IEnumerable<string> DestinationProperties
        {
            get { return new[] { PrimeName }; }
        }

        public override void Execute(Table table, int index, IShopData data, ExecutionContext context) {}

        public override void  Execute(BusinessItem bi, IShopData data, ExecutionContext context) {}
    }
}
