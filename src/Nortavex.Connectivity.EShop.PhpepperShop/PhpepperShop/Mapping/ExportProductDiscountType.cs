/*
 * Tells the shop whether a discount applies to a single article or to a discount group. A variant
 * discount exports the article type literal with the same code scheme as ExportProductCodes. A
 * group discount exports the group type literal with the group's short cache text.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop.Mapping
{
    using System;
    using System.Collections.Generic;
    using System.Xml.Linq;
    using OblaTec.BW2Browser.Tools;
    using Nortavex.Diagnostics.Extensions;

    public class ExportProductDiscountType: MappingItem
    {
        public string ShopProductDiscountType { get; private set; }
        public string ShopProductDiscountCode { get; private set; }

        public override void Load(XElement element)
        {
            ShopProductDiscountType = LoadOutArgument(element, "shopProductDiscountType", false);
            ShopProductDiscountCode = LoadOutArgument(element, "shopProductDiscountCode", false);
        }

        public override IEnumerable<string> DestinationProperties
        {
            get { return new[] { ShopProductDiscountType, ShopProductDiscountCode }; }
        }

        public override void Execute(Table table, int index, IShopData data, ExecutionContext context)
        {
            // The variant check comes first, so a row carrying both a variant and a group is
            // exported as a variant discount.
            if(table.GetValueAsInt64(index, "Discount_ProductVariant_ID") != 0L) {
                var productCode = Convert.ToString(table.GetValue(index, "Product_Code"));
                var variantCode = Convert.ToString(table.GetValue(index, "ProductVariant_Code"));
                var variantParentId = Convert.ToInt64(table.GetValue(index, "ProductVariant_Product_ID"));
                var code = variantParentId != 0
                           ? productCode + '^' + variantCode
                           : productCode;
                // Same rule as ExportProductCodes: "A1" with variant "RED" and a nonzero parent id
                // gives "A1^RED".
                data[ShopProductDiscountType] = "Artikel";
                data[ShopProductDiscountCode] = code;
                return;
            }
            var groupId = Convert.ToInt64(table.GetValue(index, "Discount_Product_Group_Dimension_ID"));
            // With neither a variant nor a group, the article type is sent with an empty code.
            if(groupId == 0L) {
                data[ShopProductDiscountType] = "Artikel";
                data[ShopProductDiscountCode] = string.Empty;
                return;
            }
            data[ShopProductDiscountType] = "Artikelrabattgruppe";
            // The short text of the cached group item becomes the discount code.
            data[ShopProductDiscountCode] = Portal.Cache.GetItemTextShort(groupId);
        }
    }
}
