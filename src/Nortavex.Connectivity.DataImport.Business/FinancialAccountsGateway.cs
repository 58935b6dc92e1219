/*
 * Imports financial accounts requiring type, currency and default tax code; unless another item
 * resolver is supplied, they are keyed by FinancialAccount_Code. The company table is loaded once
 * when the gateway is created. A row's Company_Security value is looked up by company name, and a
 * match turns on item security for the account. It also adds an item security setting granting the
 * company write and delete rights, saved to the same script after the account.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using System;
using System.Collections;
using static Nortavex.Business.Constants.Finance.Objects;

namespace Nortavex.Connectivity.DataImport
{
	public class FinancialAccountsGateway : Gateway, IGateway

    {
        Table m_Companies;
        public FinancialAccountsGateway(Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)
            : base(p, config, resolver, itemResolver)
        {
            m_BOGUID = Nortavex.Business.Constants.Finance.Objects.FinancialAccount.Guid;
            m_RequiredFields.Add("FinancialAccount_Type_Dimension_ID");
            m_RequiredFields.Add("FinancialAccount_Currency_ID");
            m_RequiredFields.Add("FinancialAccount_Default_Taxcode_ID");
            m_Companies = m_Portal.GetTableNoCacheUpdate("SELECT Company_ID, Company_Name FROM terpCompanies");
            if (itemResolver == null)
                m_ItemResolver = new KeyFieldTableResolver(p, "FinancialAccount_Code");
        }

        protected override void ImportItem(BusinessItem bItem, Hashtable values, DBScript dbs)
        {
            // Only new items (ID 0) are flagged for activation, and only when
            // ActivationAfterImport is set.
            if (ActivationAfterImport && bItem.ID == 0)
                bItem.Properties["FinancialAccount_ImportRequiresActivation"].Value = true;
            string company = GetValue("Company_Security", values);
            // -1 means no company: an empty or unknown name leaves security untouched and adds no
            // setting.
            long compID = -1;
            if (company != "")
            {
                int idx = m_Companies.GetRowIndex(company, "Company_Name");
                if (idx > -1)
                    compID = System.Convert.ToInt64(m_Companies.GetValue(idx, "Company_ID"));
                if (compID != -1)
                    bItem.Properties["FinancialAccount_ItemSecurityActive"].ManagedValue = true;
            }
            base.ImportItem(bItem, values, dbs);
            if (compID != -1)
            {
                BusinessItem item = m_Portal.CreateItem("cb143c50-ef3d-4b04-aafa-86d00e311519", false);
                // The account is referenced through a ResolveID of its unique ID, and the business
                // object by the ID looked up from the financial account GUID.
                item.Properties["ItemSecuritySetting_Item_ID"].Value = new ResolveID(bItem.UniqueId);
                item.Properties["ItemSecuritySetting_Item_BOID"].Value = m_Portal.GetItemIDbyGUID(Nortavex.Business.Constants.Finance.Objects.FinancialAccount.Guid);
                item.Properties["ItemSecuritySetting_Related_Item_ID"].Value = compID;
                item.Properties["ItemSecuritySetting_CanWrite"].Value = true;
                item.Properties["ItemSecuritySetting_CanDelete"].Value = true;
                item.SaveAndCloseToDBScript(dbs);
            }
        }
    }
}
