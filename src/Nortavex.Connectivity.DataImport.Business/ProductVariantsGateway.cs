/*
 * Imports product variants from row data, grouping consecutive rows that share a Product_Code into
 * one variant product with its variants. Each group is held as a VariantProduct whose lines are
 * Variant objects. When the code changes, the finished group is written: first the variant product
 * through a separate VariantProductsGateway, then each variant through this gateway. Each variant
 * is linked to its product by looking up Product_Code. If that lookup fails, it falls back to
 * products recorded earlier in the same run, which may not yet be committed.
 */
using System;
using System.Collections;
using System.Text;
using System.Xml.Linq;

using OblaTec.BusinessSuite;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Browser.Forms;
using Nortavex.ObjectModel;
using Nortavex.Connectivity.DataImport.Configuration;

namespace Nortavex.Connectivity.DataImport
{
    public class ProductVariantsGateway : Gateway, IGateway
    {
        public ProductVariantsGateway(Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)
            : base(p, config, resolver, itemResolver)
        {
            m_BOGUID    = Nortavex.Business.Constants.Products.Objects.Variant.Guid;

            if (itemResolver == null)
            {
                m_ItemResolver = new KeyFieldTableResolver(p, "ProductVariant_Code");
            }

            // A separate gateway writes the product part of each group, and passing null makes it
            // build its own resolver keyed on Product_Code.
            m_VariantProduct = new VariantProductsGateway(p, config, resolver, null);

            m_RequiredFields.Add("Product_Code");
            m_RequiredFields.Add("ProductVariant_Code");
            m_RequiredFields.Add("ProductVariantPrize_Sales_Taxcode_ID");
            m_RequiredFields.Add("ProductVariantPrize_Sales_FinancialAccount_ID");
            m_RequiredFields.Add("ProductVariantPrize_Purchase_Taxcode_ID");
            m_RequiredFields.Add("ProductVariantPrize_Purchase_FinancialAccount_ID");
        }

        protected override void ImportItems(XDocument XMLData)
        {
            // The product gateway's resolver is prepared here because this gateway drives it only
            // through ImportVariantProduct, not through its own ImportItems.
            m_VariantProduct.InitializeKeyFieldResolver();

            base.ImportItems(XMLData);
        }

        /// <summary>
        /// Disable check of required product variant properties.
        /// Required variant properties are checked during import of variant objects.
        /// </summary>
        protected override void CheckPropertyRequiredFields(string BOGUID, StringBuilder missedFields)
        {
        }

        protected override void ImportElementItem(OblaTec.BW2Browser.Database.DBScript dbs,
            ref int importedCount)
        {
            // Rows are grouped by consecutive Product_Code. For rows A, A, B, the first A starts a
            // group, the second A adds a Variant line, and B hands the A group (one product plus
            // two variants) to ImportGatewayObject before starting a new group. Rows with the same
            // code that are not adjacent form separate groups.
            if (m_KeyValue != this.GetValue("Product_Code"))
            {
                this.ImportGatewayObject(dbs, ref importedCount);

                m_CurrentObject = new VariantProduct(m_Items);
                // The key comes from this row's Product_Code, so each following row is compared
                // against it.
                m_KeyValue = ((VariantProduct)m_CurrentObject).Key;
            }
            else
            {
                if (m_CurrentObject == null)
                {
                    throw new InvalidOperationException("Variant object for a new product variant does not exist");
                }

                m_CurrentObject.Lines.Add(new Variant(m_Items));
            }
        }

        protected override void ImportGatewayObject(GatewayObject gwObject, OblaTec.BW2Browser.Database.DBScript dbs)
        {
            VariantProduct variantProduct = gwObject as VariantProduct;

            // The product is written before its variants, because ImportItem for each variant
            // needs the product to be found by FindID or listed in ImportedVariantProducts.
            m_VariantProduct.ImportVariantProduct(variantProduct.Properties, dbs);

            foreach (Variant variant in variantProduct.Lines)
            {
                this.ImportBusinessItem(variant.Properties, dbs);
            }
        }

        protected override void ImportItem(OblaTec.BW2Browser.BusinessObjects.BusinessItem bItem, Hashtable values, OblaTec.BW2Browser.Database.DBScript dbs)
        {
            string productCode = (string)values["Product_Code"];

            // A result of 0 means no variant product with this code was found in the database.
            long    variantProductID    = this.FindID(m_VariantProductGUID, productCode, "[{Product_Code}]");

            if (variantProductID == 0)
            {
                if (m_VariantProduct.ImportedVariantProducts.ContainsKey(productCode))
                {
                    // Setting ProductVariant_Product_ID directly,
                    // because currently imported Variant Product may be non-committed in DB
                    bItem.Properties["ProductVariant_Product_ID"].ManagedValue  = new ResolveID(new Nortavex.ObjectModel.ItemUniqueId(m_VariantProduct.ImportedVariantProducts[productCode]));
                }
                else
                {
                    throw new Exception(string.Format("Variant Product is not found for code [{0}]", productCode));
                }

            }
            else
            {
                // Under the override options an existing variant (ID not 0) must keep its product.
                // A variant stored under product ID 10 whose row now names product ID 12 is
                // rejected.
                if (ImportOption == ImportOption.OverrideExistingData || ImportOption == ImportOption.OverrideOnlyExistingData)
                {
                    if (bItem.ID != 0)
                    {
                        if (Convert.ToInt64(bItem.Properties["ProductVariant_Product_ID"].Value) != variantProductID)
                        {
                            throw new Exception("Changing Variant Product for an existing Product Variant is not allowed");
                        }
                    }
                }
                
                // Set even when unchanged, so the link is taken from Product_Code rather than from
                // any row value.
                bItem.Properties["ProductVariant_Product_ID"].ManagedValue  = variantProductID;
            }

            if (ActivationAfterImport && bItem.ID == 0)
            {
                // Only newly created variants (ID 0) are flagged for activation.
                bItem.Properties["ProductVariant_ImportRequiresActivation"].Value   = true;
            }

            base.ImportItem(bItem, values, dbs);
        }

        protected override void SetProperty(BusinessItem bItem, PropertyInfo prop, string value)
        {
            // The product link comes from Product_Code in ImportItem, so a column that sets it
            // directly is rejected; the name is compared case-insensitively.
            if (prop.Name.Equals("ProductVariant_Product_ID", StringComparison.InvariantCultureIgnoreCase))
            {
                throw new Exception("Product ID for Variants defined by Product_Code. ProductVariant_Product_ID property should not be present!");
            }

            base.SetProperty(bItem, prop, value);
        }

		# region Private Classes
        /// <summary>
        /// Product part of a row group. It takes keys prefixed Product_ or Product2_ as they are,
        /// plus any key starting with # with the # removed (#Foo becomes Foo), and starts its lines
        /// with a Variant built from the same row.
        /// </summary>
        protected class VariantProduct : GatewayObject
        {
            public VariantProduct(Hashtable items)
            {
                m_Key   = (string)items["Product_Code"];

                foreach (DictionaryEntry item in items)
                {
                    if ((item.Key as string).StartsWith("Product_",  StringComparison.InvariantCultureIgnoreCase) ||
                        (item.Key as string).StartsWith("Product2_", StringComparison.InvariantCultureIgnoreCase))
                    {
                        m_Properties.Add(item.Key, item.Value);
                    }
                    else
                    {
                        if ((item.Key as string).StartsWith("#", StringComparison.InvariantCultureIgnoreCase))
                        {
                            m_Properties.Add((item.Key as string).Substring(1), item.Value);
                        }
                    }
                }

                this.Lines.Add(new Variant(items));
            }
        }

        protected class Variant : GatewayObject
        {
            public Variant(Hashtable items)
            {
                // Keeps Product_Code for the product lookup in ImportItem. The loop then takes
                // every key not claimed by VariantProduct, so Product_Code is not added twice.
                m_Properties.Add("Product_Code", items["Product_Code"]);

                foreach (DictionaryEntry item in items)
                {
                    if (!(item.Key as string).StartsWith("Product_",  StringComparison.InvariantCultureIgnoreCase) &&
                        !(item.Key as string).StartsWith("Product2_", StringComparison.InvariantCultureIgnoreCase) &&
                        !(item.Key as string).StartsWith("#", StringComparison.InvariantCultureIgnoreCase))
                    {
                        m_Properties.Add(item.Key, item.Value);
                    }
                }
            }
        }
        # endregion
        
        private VariantProductsGateway  m_VariantProduct;

        /// <summary>
        /// Code of the group being built, compared with each row's Product_Code to detect the start
        /// of a new group.
        /// </summary>
        private string          m_KeyValue              = "";
        private string          m_VariantProductGUID    = Nortavex.Business.Constants.Products.Objects.VariantProduct.Guid;
    }
}
