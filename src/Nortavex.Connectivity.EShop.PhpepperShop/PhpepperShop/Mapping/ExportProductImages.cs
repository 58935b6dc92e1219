/*
 * Derives large and small image file names from a variant's main image, which is found in the
 * product-images dictionary of the execution context. The remote name of the first document is
 * split at its last dot and tagged "_gr" for the large image and "_kl" for the small one. Without
 * images, both fields are set to null.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop.Mapping
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Xml.Linq;
    using OblaTec.BW2Browser.Tools;
    using Nortavex.Connectivity.EShop.PhpepperShop.Documents;

    public class ExportProductImages: MappingItem
    {
        public string ShopSmallImage { get; private set; }
        public string ShopLargeImage { get; private set; }

        public override void Load(XElement element)
        {
            ShopSmallImage = LoadOutArgument(element, "shopSmallImage", true);
            ShopLargeImage = LoadOutArgument(element, "shopLargeImage", true);
        }

        public override IEnumerable<string> DestinationProperties
        {
            get { return new[] { ShopSmallImage, ShopLargeImage }; }
        }

        public override void Execute(Table table, int index, IShopData data, ExecutionContext context)
        {
            long productVariantId = table.GetValueAsInt64(index, "ProductVariant_ID");
            long productId = table.GetValueAsInt64(index, "Product_ID");
            string name = GetMainImageName(productId, productVariantId, context);
            if(name != null) {
                // The name must contain a dot; otherwise LastIndexOf returns -1 and Insert throws.
                // For example, "shoe.jpg" gives "shoe_gr.jpg" and "shoe_kl.jpg".
                int separatorOffset = name.LastIndexOf('.');
                data[ShopLargeImage] = string.Format(name.Insert(separatorOffset, "_gr"));
                data[ShopSmallImage] = string.Format(name.Insert(separatorOffset, "_kl"));
            }
            else {
                data[ShopLargeImage] = null;
                data[ShopSmallImage] = null;
            }
        }

        private string GetMainImageName(long productId, long productVariantId, ExecutionContext context)
        {
            ProductDocuments productImages;
            // The dictionary must be stored under ExecutionContext.ProductImages. Its key pairs
            // the product and variant ids, so each variant looks up its own entry.
            if(context.GetValue<Dictionary<ProductKey, ProductDocuments>>(ExecutionContext.ProductImages).TryGetValue(new ProductKey(productId, productVariantId), out productImages)) {
                return new ProductImageExporter(Portal).GetRemoteFileName(productImages, productImages.First(), 0);
            }
            return null;
        }
    }
}
