/*
 * Maps a shop item code to a product ID and a product variant ID on a sales document item. The
 * code is either a product code alone or a product code and a variant code joined by '^'. It is
 * validated and split, and then the product is looked up by Product_Code in the cache, one member
 * of a business object group at a time. A variant code is looked up next and filtered to variants
 * of that product. Without a variant part, both target properties receive the product ID, and
 * every unresolvable or ambiguous case throws an ArgumentException.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;

using Nortavex.Utils;

namespace Nortavex.Connectivity.EShop.PhpepperShop.Mapping
{
    public class ImportSalesDocumentItemProduct : MappingItem
    {
        /// <summary>
        /// Separates the product code from the variant code, e.g. PS01^PG01
        /// </summary>
        private const char VariantSeparator = '^';

        public string ShopProduct { get; private set; }

        public override void Load(XElement element)
        {
            ShopProduct = LoadInArgument(element, "shopProduct", true);
        }

        public override IEnumerable<string> DestinationProperties
        {
            get
            {
                return new[] { "SalesDocumentItem_Product_ID", "SalesDocumentItem_ProductVariant_ID" };
            }
        }

        public override void Execute(BusinessItem bi, IShopData data, ExecutionContext context)
        {
            string productCode = data[ShopProduct];

            if (!string.IsNullOrEmpty(productCode))
            {
                // "PS01^PG01" splits into product "PS01" and variant "PG01", and "PS01" gives a
                // single part. "^PG01", "PS01^" and "A^B^C" each throw in one of the three checks
                // below.
                string[] arrProductCode = productCode.Split(new Char[] { VariantSeparator });

                if (arrProductCode[0].IsEmpty())
                {
                    throw new System.ArgumentException("Invalid shop code: " + data[ShopProduct] + ". The product part of the code is empty");
                }

                if (arrProductCode.Length == 2 && arrProductCode[1].IsEmpty())
                {
                    throw new System.ArgumentException("Invalid shop code: " + data[ShopProduct] + ". The variant part of the code is empty");
                }

                if (arrProductCode.Length > 2)
                {
                    throw new System.ArgumentException(string.Format("Invalid shop code: {0}. The variant separator [{1}] may be used at most once in the shop code", data[ShopProduct], VariantSeparator));
                }

                productCode = arrProductCode[0];

                long productId = 0;

                // Each member type of the group is tried in turn, and the first non-zero ID wins.
                // Member order therefore decides the result when the same code exists in more than
                // one type.
                foreach (BusinessObjectInfo boInfo in Portal.ConfigurationInfo.BusinessObjectGroupInfos["ccb2daa1-c3e0-49d6-8123-31a97c087e96"].Members())
                {
                    productId = Portal.Cache.get_LookupItemID(boInfo.GUID, productCode, "[{Product_Code}]", true);

                    if (productId != 0)
                    {
                        break;
                    }
                }

                // Zero means no member type knew the code.
                if (productId == 0)
                {
                    throw new System.ArgumentException("Product code cannot be resolved: " + productCode + ". Shop code: " + data[ShopProduct]);
                }

                long productVariantId = 0;

                if (arrProductCode.Length == 2)
                {
                    string productVariantCode = arrProductCode[1];

                    // The variant lookup by code alone can return variants of other products, so
                    // each match is kept only when its cached ProductVariant_Product_ID equals the
                    // product just found.
                    var productVariants = Portal.Cache.LookupItemIDs("1d825345-757b-4da8-8c50-751924548817", productVariantCode, "[{ProductVariant_Code}]", String.Empty, true).Where(c => Convert.ToInt64(Portal.Cache.GetCachedValue(c.ID, "ProductVariant_Product_ID")) == productId).ToList();

                    // Exactly one variant must remain. Two variants with the same code under the
                    // same product, or none at all, stop the import.
                    if (productVariants.Count() > 1)
                    {
                        throw new System.ArgumentException("Single product variant cannot be identified. There are several product variants with code:" + productVariantCode + " and product code:" + productCode);
                    }
                    else if (productVariants.Count() == 0)
                    {
                        throw new System.ArgumentException("Product variant code cannot be resolved: " + productVariantCode + ". Shop code: " + data[ShopProduct]);
                    }

                    productVariantId = productVariants[0].ID;
                }
                else
                {
                    // A code without a variant part uses the product ID as its own variant ID.
                    productVariantId = productId;
                }

                bi.Properties["SalesDocumentItem_Product_ID"].Value = productId;
                bi.Properties["SalesDocumentItem_ProductVariant_ID"].Value = productVariantId;
            }
            else
            {
                // A missing or empty product code is an error, not a skip, so every imported item
                // line must carry a product code.
                throw new System.ArgumentException("Shop data contains no product code.");
            }
        }
    }
}
