/*
 * Builds the shop product code and, for variants, the parent product code from the row's product
 * and variant codes.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop.Mapping
{
    using System;
    using System.Collections.Generic;
    using System.Xml.Linq;
    using OblaTec.BW2Browser.Tools;

    public class ExportProductCodes: MappingItem
    {
        public string ShopProduct { get; private set; }
        public string ShopParentProduct { get; private set; }

        public override void Load(XElement element)
        {
            ShopProduct = LoadOutArgument(element, "shopProduct", false);
            ShopParentProduct = LoadOutArgument(element, "shopParentProduct", false);
        }

        public override IEnumerable<string> DestinationProperties
        {
            get { return new[] { ShopProduct, ShopParentProduct }; }
        }

        public override void Execute(Table table, int index, IShopData data, ExecutionContext context)
        {
            var productCode = Convert.ToString(table.GetValue(index, "Product_Code"));
            var variantCode = Convert.ToString(table.GetValue(index, "ProductVariant_Code"));
            var variantParentId = Convert.ToInt64(table.GetValue(index, "ProductVariant_Product_ID"));
            // A nonzero parent product id marks the row as a variant. Product "A1" with variant
            // "RED" gives code "A1^RED" and parent "A1", while a plain product gives "A1" and a
            // null parent.
            var code = variantParentId != 0 
                       ? productCode + '^' + variantCode
                       : productCode;
            var parentCode = variantParentId != 0
                             ? productCode
                             : null;
            // Both fields are optional, and each is written only when it is configured.
            if(!string.IsNullOrEmpty(ShopProduct)) {
                data[ShopProduct] = code;
            }
            if(!string.IsNullOrEmpty(ShopParentProduct)) {
                data[ShopParentProduct] = parentCode;
            }
        }
    }
}
