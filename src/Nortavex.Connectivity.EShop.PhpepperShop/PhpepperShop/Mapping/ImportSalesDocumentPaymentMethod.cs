/*
 * Sets the payment condition and debtor financial account of an imported sales document from the
 * shop's payment method name. Load builds a table from Configuration/PaymentMethod elements, each
 * with a Shop name and optional PrimeMethod and DebtorAccount codes. Those codes are resolved to
 * IDs at load time, the first through the cache and the second through a database query limited to
 * the company in the settings. Execute looks the shop value up in that table and writes only the
 * IDs that were configured. Load must run before Execute, because Load creates the table.
 */
using System;
using System.Collections.Generic;
using System.Xml.Linq;

using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Global;

using Nortavex.Utils;
using Nortavex.Connectivity.EShop.PhpepperShop.Settings;

namespace Nortavex.Connectivity.EShop.PhpepperShop.Mapping
{
    public class ImportSalesDocumentPaymentMethod : MappingItem
    {
        /// <summary>
        /// The settings supply CompanyId for the debtor account query in Load, so they must be set
        /// before Load runs.
        /// </summary>
        public ImportSalesDocumentPaymentMethod(IImportConnectorSettings settings)
        {
            this.settings = settings;
        }

        public string ShopName { get; private set; }

        /// <summary>
        /// Kept for the company restriction of the debtor account lookup.
        /// </summary>
        protected IImportConnectorSettings settings;
        /// <summary>
        /// Keys are shop payment method names compared with the dictionary's default case-sensitive
        /// comparer; values hold the resolved IDs.
        /// </summary>
        private Dictionary<string, PrimePaymentMethod> m_Methods;

        public override void Load(XElement element)
        {
            ShopName = LoadInArgument(element, "shopMethod", true);
            m_Methods = new Dictionary<string, PrimePaymentMethod>();

            // Without a Configuration element the table stays empty, and Execute then never writes
            // anything.
            var configurationElement = element.Element("Configuration");

            if (configurationElement != null)
            {
                foreach (var methodElement in configurationElement.Elements("PaymentMethod"))
                {
                    var method = new PrimePaymentMethod();

                    string shop = null;

                    if (methodElement.Element("Shop") != null)
                    {
                        shop = methodElement.Element("Shop").Value;
                    }

                    // A PaymentMethod entry without a Shop value stops the whole load.
                    if (string.IsNullOrEmpty(shop))
                    {
                        throw new ArgumentException("Payment method configuration element requires Shop element");
                    }

                    string primeMethod = null;

                    if (methodElement.Element("PrimeMethod") != null)
                    {
                        primeMethod = methodElement.Element("PrimeMethod").Value;
                    }

                    // A missing or empty PrimeMethod, or "Default" in any letter case, stores
                    // null, and Execute then leaves the document's payment condition unchanged.
                    if (string.IsNullOrEmpty(primeMethod) || primeMethod.Equals("Default", StringComparison.InvariantCultureIgnoreCase))
                    {
                        method.MethodId = null;
                    }
                    else
                    {
                        method.MethodId = Portal.Cache.get_LookupItemID("c177ca33-cd54-4afe-a2d2-f4666d823cd3", primeMethod, "[{PaymentCondition_Code}]", false);
                        // Zero from the cache lookup means the code is unknown, and the
                        // configuration is rejected at load time rather than during import.
                        if (method.MethodId == 0)
                        {
                            throw new ArgumentException(String.Format("Prime payment method code cannot be resolved: {0}", primeMethod));
                        }
                    }

                    string debtorFinancialAccount = null;

                    if (methodElement.Element("DebtorAccount") != null)
                    {
                        debtorFinancialAccount = methodElement.Element("DebtorAccount").Value;
                    }

                    // As with PrimeMethod, missing, empty or "Default" means no debtor account is
                    // written.
                    if (!string.IsNullOrEmpty(debtorFinancialAccount) && !debtorFinancialAccount.Equals("Default", StringComparison.InvariantCultureIgnoreCase))
                    {
                        // The query picks an active financial account with the given code that
                        // either has item security turned off or is linked to the configured
                        // company through an item security setting.
                        string query =
                            "SELECT FinancialAccount_ID " +
                            "FROM terpFinancialAccounts " +
                            "WHERE FinancialAccount_Active = 1 AND FinancialAccount_Code = " + BW2GlobalModule.CDBStr(debtorFinancialAccount) +
                            " AND (FinancialAccount_ItemSecurityActive = 0 OR FinancialAccount_ID IN " +
                            "( " +
                            "SELECT ItemSecuritySetting_Item_ID " +
                            "FROM terpItemsSecuritySettings " +
                            "WHERE ItemSecuritySetting_Related_Item_ID = " + settings.CompanyId + "))";

                        method.DebtorFinancialAccountId = Convert.ToInt64(Portal.GetSQLValue(query));

                        // Zero means no matching account was found, so loading fails here.
                        if (method.DebtorFinancialAccountId == 0)
                        {
                            throw new ArgumentException(String.Format("Prime payment method debtor account code cannot be resolved: {0}", debtorFinancialAccount));
                        }
                    }
                    else
                    {
                        method.DebtorFinancialAccountId = null;
                    }

                    // Dictionary.Add throws ArgumentException when two entries use the same Shop
                    // name.
                    m_Methods.Add(shop, method);
                }
            }
        }

        /// <summary>
        /// Null in either ID means the matching document property is left as it is.
        /// </summary>
        private class PrimePaymentMethod
        {
            public long? MethodId { get; set; }
            public long? DebtorFinancialAccountId { get; set; }
        }

        public override IEnumerable<string> DestinationProperties
        {
            get
            {
                return new[] { "SalesDocument_PaymentCondition_ID", "SalesDocument_FinancialAccount_ID" };
            }
        }

        public override void Execute(BusinessItem bi, IShopData data, ExecutionContext context)
        {
            string targetValue = data[ShopName];

            // A shop method that is empty or not configured is ignored silently, and no error is
            // raised.
            if (!string.IsNullOrEmpty(targetValue) && m_Methods.ContainsKey(targetValue))
            {
                if (m_Methods[targetValue].MethodId.HasValue)
                {
                    bi.Properties["SalesDocument_PaymentCondition_ID"].Value = m_Methods[targetValue].MethodId.Value;
                }

                if (m_Methods[targetValue].DebtorFinancialAccountId.HasValue)
                {
                    bi.Properties["SalesDocument_FinancialAccount_ID"].Value = m_Methods[targetValue].DebtorFinancialAccountId.Value;
                }
            }
        }
    }
}
