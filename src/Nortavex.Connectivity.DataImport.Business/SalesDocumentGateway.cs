/*
 * Base import for sales documents. The constructor reads the OverwriteNumber and
 * NoProductAsTextLine flags, uses the document number as the default key, registers account-number
 * resolvers for the account fields and sets the required and prohibited header fields. SetProperty
 * never writes the document number. When OverwriteNumber is set, ImportItem writes the number
 * after the base import with direct SQL in the same DB script and rebuilds the item cache entry.
 * Concrete subclasses set the business object GUID.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Infos;
using OblaTec.BusinessSuite.SalesPurchaseBase.Documents;
using BW2Global = OblaTec.BW2Global.BW2GlobalModule;

namespace Nortavex.Connectivity.DataImport
{
    public abstract class SalesDocumentGateway : Gateway, IGateway
    {
        /// <summary>
        /// Both flags are false unless their configuration element exists.
        /// </summary>
        protected bool m_OverwriteNumber;
        protected bool m_NoProductAsTextLine;

        public SalesDocumentGateway(OblaTec.BW2Browser.Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)
            : base(p, config, resolver, itemResolver)
        {
            // Convert.ToBoolean accepts "true" or "false" in any case; any other element text
            // throws a FormatException.
            System.Xml.Linq.XElement node = config.GatewayElement.Element((System.Xml.Linq.XName)"OverwriteNumber");
            if (node != null) m_OverwriteNumber = Convert.ToBoolean(node.Value);
            node = config.GatewayElement.Element((System.Xml.Linq.XName)"NoProductAsTextLine");
            if (node != null) m_NoProductAsTextLine = Convert.ToBoolean(node.Value);

            if (itemResolver == null)
            {
                m_ItemResolver = new KeyFieldTableResolver(p, "SalesDocument_Number");
            }
            // The resolver passed in must be a ResolverCollection, or this cast throws.
            ResolverCollection resolvers = (ResolverCollection)resolver;
            // One account-number resolver serves both account fields. Both are registered only
            // when the sales account path is not already present.
            if (!resolvers.Contains("/[@SalesDocument_Account_ID]"))
            {
                KeyFieldTableResolver res = new KeyFieldTableResolver(p, "Account_Number");
                resolvers.Add("/[@SalesDocument_Account_ID]", res);
                resolvers.Add("/[@SalesDocument_AddressInvoiceTo_Account_ID]", res);
            }

            // The first key field of the item resolver must be filled, along with the personnel
            // field.
            m_RequiredFields.Add(m_ItemResolver.KeyFields.First<string>());
            m_RequiredFields.Add("SalesDocument_Personnel_ID");
            // Header totals are not accepted from input.
            m_ProhibitedFields.AddRange(new string[]
            {
                "SalesDocument_AmountTotal",
                "SalesDocument_AmountTotalBC",
                "SalesDocument_AmountTotalCC",
                "SalesDocument_AmountTotalFAC",
                "SalesDocument_AmountTax",
                "SalesDocument_AmountTaxBC",
                "SalesDocument_AmountTaxCC",
                "SalesDocument_AmountTaxFAC",
                "SalesDocument_AmountRoundingDiff",
                "SalesDocument_AmountTaxRoundingDiff",
                "SalesDocument_AmountRoundingCorrection"
            });
        }

        protected override void AddSpecificConfigurationSettings(System.Xml.Linq.XElement gatewayElement)
        {
            gatewayElement.Add(new System.Xml.Linq.XElement("OverwriteNumber", this.m_OverwriteNumber));
            gatewayElement.Add(new System.Xml.Linq.XElement("NoProductAsTextLine", this.m_NoProductAsTextLine));
        }

        protected override void ImportItem(BusinessItem bItem, Hashtable values, DBScript dbs)
        {
            if (ActivationAfterImport && bItem.ID == 0)
            {
                bItem.Properties["SalesDocument_ImportRequiresActivation"].ManagedValue = true;
            }
            // The number is taken before the base import; SetProperty skips it, so without
            // OverwriteNumber this code does not write the imported number.
            var salesDocumentNumber = values.ContainsKey("SalesDocument_Number") ? values["SalesDocument_Number"] as string : null;
            base.ImportItem(bItem, values, dbs);
            if (m_OverwriteNumber && (!string.IsNullOrEmpty(salesDocumentNumber)))
            {
                // A new document has no ID until the script runs, so the SQL targets it through
                // its resolver string. Its cache row is deleted before a new entry is created.
                if (bItem.ID == 0)
                {
                    dbs.AddSQL("UPDATE terpSalesDocuments SET SalesDocument_Number=" + BW2Global.CDBStr(salesDocumentNumber)
                        + " WHERE SalesDocument_ID = " + ResolveID.GetResolverString(dbs, bItem.GUID));
                    dbs.AddSQL("DELETE FROM tbw2ItemCache WHERE ItemCache_Item_ID=" + ResolveID.GetResolverString(dbs, bItem.GUID));
                    m_Portal.ConfigurationInfo.BusinessObjectInfos[this.m_BOGUID].CreateCacheEntry(dbs, ResolveID.GetResolverString(dbs, bItem.GUID));
                }
                else
                {
                    // An existing document is updated by its ID, and its cache entry is then
                    // created again without a prior delete.
                    dbs.AddSQL("UPDATE terpSalesDocuments SET SalesDocument_Number="
                        + BW2Global.CDBStr(salesDocumentNumber) + " WHERE SalesDocument_ID = " + bItem.ID);
                    m_Portal.ConfigurationInfo.BusinessObjectInfos[m_BOGUID].CreateCacheEntry(dbs, bItem.ID.ToString());
                }
            }
        }

        protected override void SetProperty(BusinessItem bItem, OblaTec.BW2Browser.Infos.PropertyInfo prop, string value)
        {
            string name = prop.Name;
            // The number is skipped here and written only through ImportItem when OverwriteNumber
            // is set.
            if (name == "SalesDocument_Number")
            {
                //Nur bei der Erstellung einbeziehen
            }
            else
            {
                base.SetProperty(bItem, prop, value);
            }
        }
    }
}
