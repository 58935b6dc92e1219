/*
 * Invoicing rule due on a single date: it uses the base service query and billing steps, switches
 * itself inactive after one execution, and on save refuses a second item of the same type with the
 * same date under the same parent rule.
 */
using System;
using System.Data;
using Nortavex.Business;
using OblaTec.BusinessSuite;
using MailBee.Mime;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Communication;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using OblaTec;
using Microsoft.VisualBasic;
using Nortavex.Business.Projects;
using OblaTec.BW2Browser;

namespace Nortavex.Business.Sales.Projects
{
	public class RuleOnDate : Rule
	{
		public override void UpdateRule()
		{
			base.UpdateRule();
			// A date rule has no next date, so it is switched inactive after its single run.
			Properties["ProjectInvoicingRuleItem_Active"].Value = 0;
		}

		protected override void OnBeforeSave(ref bool Cancel)
		{
			base.OnBeforeSave(ref Cancel);
            // Counts other items that share type, date and parent rule, excluding this one by ID;
            // for a new item the ID is zero, so every match counts.
            if (Convert.ToInt32(GetSQLValue("SELECT count(*) FROM terpProjectInvoicingRulesItems " + " WHERE ProjectInvoicingRuleItem_BOID=" + Properties["ProjectInvoicingRuleItem_BOID"].Value + " AND ProjectInvoicingRuleItem_Date=" + BusinessProperty.GetTimeStamp(Convert.ToDateTime(Properties["ProjectInvoicingRuleItem_Date"].Value), DateFormat.GeneralDate) + " AND ProjectInvoicingRuleItem_ProjectInvoicingRule_ID = " + Properties["ProjectInvoicingRuleItem_ProjectInvoicingRule_ID"].Value + " AND ProjectInvoicingRuleItem_ID <> " + ID)) > 0)
			{
				throw new BW2CancelledException("ProjectInvoicingMultipleSheduledRulesOnDate");
			}
		}

	}

}
