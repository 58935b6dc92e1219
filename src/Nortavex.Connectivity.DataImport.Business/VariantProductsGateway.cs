/*
 * Imports variant products, the parent records of product variants, and records which Product_Code
 * was set on which item GUID during the run. ProductVariantsGateway calls
 * InitializeKeyFieldResolver and then ImportVariantProduct for each row group. It reads
 * ImportedVariantProducts to link variants to products that may not be committed yet.
 */
using System;
using System.Collections;
using System.Collections.Generic;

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
    public class VariantProductsGateway : Gateway, IGateway
    {
        public VariantProductsGateway(Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)
            : base(p, config, resolver, itemResolver)
        {
            m_BOGUID    = Nortavex.Business.Constants.Products.Objects.VariantProduct.Guid;

            if (itemResolver == null)
            {
                m_ItemResolver = new KeyFieldTableResolver(p, "Product_Code");
            }

            m_RequiredFields.Add("Product_Code");
            m_RequiredFields.Add("Product_Unit_ID");
        }

        public Dictionary<string, string> ImportedVariantProducts
        {
            get { return m_ImportedVariantProducts; }
        }
        /// <summary>
        /// Maps Product_Code to the GUID of the item it was set on. For a duplicate code, the first
        /// GUID recorded is kept.
        /// </summary>
        private Dictionary<string, string> m_ImportedVariantProducts = new Dictionary<string, string>();

        protected override void ImportItem(OblaTec.BW2Browser.BusinessObjects.BusinessItem bItem, Hashtable values, OblaTec.BW2Browser.Database.DBScript dbs)
        {
            if (ActivationAfterImport && bItem.ID == 0)
            {
                // Only new items (ID 0) are flagged for activation after import.
                bItem.Properties["Product_ImportRequiresActivation"].Value = true;
            }

            base.ImportItem(bItem, values, dbs);
        }

        public void ImportVariantProduct(Hashtable items, OblaTec.BW2Browser.Database.DBScript dbs)
        {
            OblaTec.BW2Browser.BusinessObjects.BusinessItem item = null;

            try
            {
                // GetBusinessItem may leave item null, in which case nothing is imported for this
                // group.
                GetBusinessItem(ref item, items);

                if (item != null)
                {
                    this.ImportItem(item, items, dbs);
                    item.CloseToDBScript(dbs);
                }
            }
            finally
            {
                // Closes the item if it is still open, for example when ImportItem throws before
                // CloseToDBScript runs.
                if (item != null && !item.IsClosed)
                {
                    item.Close();
                }
            }
        }

        public void InitializeKeyFieldResolver()
        {
            // For CreateAlways the resolver is left uninitialized; for the other options this must
            // run before rows are imported.
            if (ImportOption != ImportOption.CreateAlways)
            {
                m_ItemResolver.Initialize();
            }
        }

        protected override void SetProperty(BusinessItem bItem, PropertyInfo prop, string value)
        {
            if (prop.Name.Equals("Product_Code", StringComparison.InvariantCultureIgnoreCase))
            {
                // The code is recorded before the base call, so the entry remains even if setting
                // the value then fails.
                if (!m_ImportedVariantProducts.ContainsKey(value))
                {
                    m_ImportedVariantProducts.Add(value, bItem.GUID);
                }
            }

            base.SetProperty(bItem, prop, value);
        }
    }
}
