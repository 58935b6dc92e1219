/*
 * Imports financial accounts from a chart-of-accounts layout. Account_Code and Account_Type
 * headers are renamed to the financial account fields, the default tax code is no longer required,
 * and only rows whose Entry_Type is entry are imported.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Xml.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.Connectivity.DataImport
{
    public class ChartOfAccountsFinancialAccountsGateway: FinancialAccountsGateway, IGateway
    {
		public ChartOfAccountsFinancialAccountsGateway(Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver) : base(p, config, resolver, itemResolver)
		{
			m_RequiredFields.Remove("FinancialAccount_Default_Taxcode_ID");
		}

		protected override void ParseHeader(XElement header)
		{
			base.ParseHeader(header);
			// Loops over a copy of the keys so that values can be replaced while iterating.
			// Matching ignores case.
			foreach (int key in m_Fields.Keys.ToList())
			{
				if (m_Fields[key].Equals("Account_Code", StringComparison.InvariantCultureIgnoreCase))
					m_Fields[key] = "FinancialAccount_Code";
				if (m_Fields[key].Equals("Account_Type", StringComparison.InvariantCultureIgnoreCase))
					m_Fields[key] = "FinancialAccount_Type_Dimension_ID";
			}
        }

		protected override void ImportElementItem(DBScript dbs, ref int importedCount)
		{
			// Other or missing Entry_Type values skip the row without calling the base import.
			if ("entry".Equals((string)m_Items["Entry_Type"], StringComparison.InvariantCultureIgnoreCase))
				base.ImportElementItem(dbs, ref importedCount);
		}
	}
}
