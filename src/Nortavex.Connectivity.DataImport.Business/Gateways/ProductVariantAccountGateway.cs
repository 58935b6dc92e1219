/*
 * Imports rows linking an account to a product, bill of materials or variant, and accepts only a
 * batch size of 1. For each row the product code is resolved to an ID, that item is opened
 * read-only, and a new child item is created under it. Depending on the import option, this new
 * item is kept, dropped, or replaced by the existing link row opened for write. The constructor
 * replaces the item resolver given to the base with one keyed on the variant and account fields.
 */
using System;
using System.Collections;
using System.Linq;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using Nortavex.BW2Client.Extensions;
using Nortavex.Connectivity.DataImport;
using static Nortavex.Business.Constants.Products.Objects;

namespace Nortavex.Connectivity.DataImport.Gateways
{
    public abstract class ProductVariantAccountGateway : Gateway
    {
        #region Members (4)

        // Public Members (1)

        public ProductVariantAccountGateway(OblaTec.BW2Browser.Portal p, DataImportConfig config,IGatewayResolver resolver, KeyFieldResolver itemResolver)
            : base(p, config, resolver, itemResolver)
        {
            m_ItemResolver = new KeyFieldTableResolver(p, new String[] { "ProductVariantAccount_ProductVariant_ID", 
                "ProductVariantAccount_Account_ID"});               
        
            // Any batch size other than 1 is rejected at construction with an ArgumentException.
            if (config.BatchSize != 1)
            {
                throw new ArgumentException("Unsupported option. Batch size should be 1.");
            }

            m_RequiredFields.Add("ProductVariantAccount_Account_ID");            
            m_RequiredFields.Add("ProductVariantAccount_ProductVariant_ID");
        }

        // Protected Members (3)

        protected override bool GetBusinessItem(ref BusinessItem bItem, Hashtable items)
        {
            String sProduct = (String) items["ProductVariantAccount_ProductVariant_ID"];
            // Resolve product (or variant or bom)
            Int64 productId = ResolveProductVariantId(sProduct);

            BusinessItem biProduct = null;
            try
            {
                // The finally block closes the product item even when the account lookup or the
                // query throws.
                biProduct = m_Portal.OpenItem(productId, BusinessItem.OpenStyle.OpenReadOnly);
                bItem = biProduct.CreateItem(m_BOGUID);

                String account = (string)items["ProductVariantAccount_Account_ID"];
                bItem = TryLoadExistingRelation(bItem, account, productId, biProduct);
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(biProduct);
            }

            // Returns true only when an item remains and its ID is 0. An existing row opened for
            // write and a skipped row, left null, both yield false.
            return bItem != null && bItem.ID == 0;
        }

        /// <summary>
        /// Returns a new item, an existing row opened in edit mode, or null when the import option
        /// says to skip the row. With CreateAlways no lookup is made and the new item is returned.
        /// </summary>
        protected BusinessItem TryLoadExistingRelation(BusinessItem bItem, String accountKey, Int64 productVariantId, BusinessItem biProduct)
        {                        
            //set account ID - based on the property's key field.
            if (ImportOption != ImportOption.CreateAlways)
            {
                // The account ID used by the query is read back from this property after
                // SetProperty has filled it from the key.
                SetProperty(bItem, bItem.BusinessObject.PropertyInfos["ProductVariantAccount_Account_ID"], accountKey);
                Int64 accountID = bItem.Properties["ProductVariantAccount_Account_ID"].ValueAsInt64;

                // SingleOrDefault yields 0 when no link row matches this business object, account
                // and product, and it throws if several rows match.
                Int64 existingRowId = DataTableProviderHelper.GetTableRows(m_Portal.GetTableNoCacheUpdate(
                   String.Format(@"SELECT ProductVariantAccount_ID
FROM terpProductsVariantsAccounts
WHERE ProductVariantAccount_BOID = {0}
AND ProductVariantAccount_Account_ID = {1}
AND ProductVariantAccount_ProductVariant_ID = {2}", m_Portal.GetItemIDbyGUID(m_BOGUID), accountID, productVariantId)
                    )).Select(r => Convert.ToInt64(r["ProductVariantAccount_ID"])).SingleOrDefault();

                // With no existing row, OverrideOnlyExistingData drops the item and any other
                // option keeps the new one. With an existing row, IgnoreExistingData drops it and
                // any other option opens that row for write instead.
                if (existingRowId == 0)
                {
                    if (ImportOption == ImportOption.OverrideOnlyExistingData)
                    {
                        bItem.Close();
                        bItem = null;
                    }
                    return bItem;
                }
                else
                {
                    if (ImportOption == ImportOption.IgnoreExistingData)
                    {
                        bItem.Close();
                        bItem = null;
                        return bItem;
                    }
                    else
                    {
                        bItem.Close();
                        // The new item is closed first, then the row with existingRowId is opened
                        // under the product, so the import writes over that existing row.
                        bItem = biProduct.OpenItem(existingRowId, m_Portal.GetItemIDbyGUID(m_BOGUID), BusinessItem.OpenStyle.OpenForWrite);
                    }
                }
            }        
            return bItem;
        }



        /// <summary>
        /// Searches the Short field of products, then bills of materials, then variants, and
        /// returns the first nonzero ID. A code present as both product and variant therefore
        /// resolves to the product, and an ArgumentException follows when all three searches give
        /// 0.
        /// </summary>
        protected Int64 ResolveProductVariantId(String productCode)
        {
            //try product first.            
            Int64 id = FindID(Product.Guid, productCode, "Short");
            if (id != 0)
            {
                return id;
            }

            id = FindID(BillOfMaterials.Guid, productCode, "Short");
            if (id != 0)
            {
                return id;
            }

            id = FindID(Variant.Guid, productCode, "Short");
            if (id != 0)
            {
                return id;
            }

            throw new ArgumentException("Cannot resolve product code [" + productCode + "] to either product, bill of materials or a variant");
        }

        #endregion Members
    }
}
