/*
 * Imports chart-of-accounts rows as grouping or entry business objects of one chart and builds
 * their tree from each row's report level. The constructor reads the chart ID and an optional
 * financial-account filter from the gateway element. ParseHeader renames two columns,
 * ImportElementItem picks the object type per row, and SetAdditionalProperties derives node order
 * and parent. m_parents carries state from row to row, so the tree depends on rows arriving in
 * order with parents before children.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using Nortavex.ObjectModel;

namespace Nortavex.Connectivity.DataImport
{
    public class ChartOfAccountsGateway : Gateway, IGateway
    {
        /// <summary>
        /// One slot per report level (index = level − 1) holding the GUID and node order of the
        /// latest item at that level; deeper slots are cleared whenever a shallower item arrives.
        /// </summary>
        private Tuple<string, int>[] m_parents = new Tuple<string, int>[6];
        private long m_chartId;

        public ChartOfAccountsGateway(Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver) : base(p, config, resolver, itemResolver) 
        {
            m_BOGUID = Nortavex.Business.Constants.Finance.Objects.GeneralLedgerGrouping.Guid;
            m_ItemResolver = new KeyFieldTableResolver(p, "FinancialAccountStructure_Code");

            XAttribute attr = config.GatewayElement.Attribute("ChartId");
            if (attr != null)
            {
                // A ChartId attribute is required; SetAdditionalProperties ties every imported
                // item to this chart.
                m_chartId = Convert.ToInt64(attr.Value);
            }
            else
            {
                throw new ArgumentException("Empty chart account id");
            }
            

            attr = config.GatewayElement.Attribute("FinancialAccountIds");
            if (attr != null)
            {
                // Non-numeric entries are dropped. For example, "12; x;7" yields IDs 12 and 7 and
                // the filter "FinancialAccount_ID IN (12,7)".
                string[] items = attr.Value.Split(new[] { ";" }, StringSplitOptions.RemoveEmptyEntries);
                List<string> ids = new List<string>();
                foreach (string item in items)
                {
                    long id;
                    if (long.TryParse(item.Trim(), out id))
                    {
                        ids.Add(id.ToString());
                    }
                }
                KeyFieldTableResolver fTables = new KeyFieldTableResolver(p, "FinancialAccount_Code");
                fTables.Initialize("terpFinancialAccounts", "FinancialAccount_ID", "FinancialAccount_ID IN (" + string.Join(",", ids) + ")");
                ResolverCollection coll = new ResolverCollection();
                // Only the financial-account reference attribute is resolved against the filtered
                // accounts; every other attribute goes to the cache resolver.
                coll.Add("/[@FinancialAccountStructure_FinancialAccount_ID]", fTables);
                coll.Add("/[@*]", new CacheResolver());
                m_GatewayResolver = coll;
            }
            
        }

        protected override void ParseHeader(XElement header)
        {
            base.ParseHeader(header);
            List<int> keys = m_Fields.Keys.ToList();
            foreach (int key in keys)
            {
                // Matching ignores case, so "account_code" is renamed as well.
                if (m_Fields[key].Equals("Account_Code", StringComparison.InvariantCultureIgnoreCase))
                {
                    m_Fields[key] = "FinancialAccountStructure_Code";
                }
                if (m_Fields[key].Equals("Account_Type", StringComparison.InvariantCultureIgnoreCase))
                {
                    m_Fields[key] = "FinancialAccountStructure_Type_Dimension_ID";
                }
            }
        }

        protected override void ImportElementItem(DBScript dbs, ref int importedCount)
        {
            // m_BOGUID is set on every row because otherwise it would keep the object type of the
            // previous row.
            if ("entry".Equals((string)m_Items["Entry_Type"], StringComparison.InvariantCultureIgnoreCase))
            {
                m_BOGUID = Business.Constants.Finance.Objects.GeneralLedgerEntry.Guid;
                // Entries point to a financial account instead of carrying their own code. The
                // code value therefore moves to the account reference field, and the type and code
                // fields are removed.
                m_Items.Add("FinancialAccountStructure_FinancialAccount_ID", m_Items["FinancialAccountStructure_Code"]);
                m_Items.Remove("FinancialAccountStructure_Type_Dimension_ID");
                m_Items.Remove("FinancialAccountStructure_Code");
            }
            else
            {
                m_BOGUID = Business.Constants.Finance.Objects.GeneralLedgerGrouping.Guid;
            }

            base.ImportElementItem(dbs, ref importedCount);
        }

        protected override void SetAdditionalProperties(BusinessItem bItem)
        {
            int level = 0;
            // The detail-level dimension maps to levels 1 to 6; any other value throws below.
            long pId = Convert.ToInt64(bItem.Properties["FinancialAccountStructure_DetailLevel_Dimension_ID"].Value);

            if (pId == Business.Constants.Common.Dimensions.ReportLevel1.Id)
            {
                level = 1;
            }
            else if (pId == Business.Constants.Common.Dimensions.ReportLevel2.Id)
            {
                level = 2;
            }
            else if (pId == Business.Constants.Common.Dimensions.ReportLevel3.Id)
            {
                level = 3;
            }
            else if (pId == Business.Constants.Common.Dimensions.ReportLevel4.Id)
            {
                level = 4;
            }
            else if (pId == Business.Constants.Common.Dimensions.ReportLevel5.Id)
            {
                level = 5;
            }
            else if (pId == Business.Constants.Common.Dimensions.ReportLevel6.Id)
            {
                level = 6;
            }

            if (level == 0)
            {
                throw new ArgumentException("Wrong level number");
            }

            // Order continues from the last item at the same level, or starts at 1 when that level
            // is empty.
            int order = 0;
            if (m_parents[level -1] != null)
            {
                order = m_parents[level - 1].Item2;
            }

            ++order;
            bItem.Properties["FinancialAccountStructure_NodeOrder"].Value = order;
            m_parents[level - 1] = new Tuple<string, int>(bItem.GUID, order);

            // Clearing the deeper levels restarts their numbering under the new node.
            for (int j = level; j < 6; j++)
            {
                m_parents[j] = null;
            }

            // The parent is the nearest filled shallower level. Example with rows A(L1), B(L2),
            // C(L2), D(L3), E(L1): A gets order 1; B gets order 1 with parent A; C gets order 2
            // with parent A; D gets order 1 with parent C; E gets order 2 and no parent. A level-3
            // row directly after A gets parent A.
            if (level > 1)
            {
                int i = level - 1;
                string parentId = null;
                while (string.IsNullOrEmpty(parentId) && i > 0)
                {
                    i--;
                    if (m_parents[i] != null)
                    {
                        parentId = m_parents[i].Item1;
                    }
                }
                if (!string.IsNullOrEmpty(parentId))
                {
                    bItem.Properties["FinancialAccountStructure_Parent_FinancialAccountStructure_ID"].Value = new ResolveID(new Nortavex.ObjectModel.ItemUniqueId(parentId), true);
                }
            }

            // Every item gets the chart ID read in the constructor, whatever its level.
            bItem.Properties["FinancialAccountStructure_AccountChart_Dimension_ID"].Value = m_chartId;
        }
    }
}
