/*
 * Invoicing rule that fires once work is finished: it selects the project's unbilled services of
 * the service business object type as soon as the chosen task, or for a project-wide rule the
 * project itself, has the completed status. Unlike the base query, it ignores the rule date, the
 * service end date and the rules of other tasks. After one execution UpdateRule switches it
 * inactive, and saving refuses a second such item of the same type under the same parent rule.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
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

	public class RuleAtProjectEnd : Rule
	{
		public override string GetSqlForServiceSelection(DateTime date, List<long> alreadyInviocedServicesIDs)
		{
			if (m_ProjectID == 0)
	{
		throw new InvalidOperationException("Rule should have a valid project");
	}
			// Restricts rows to the service business object type, on top of the unbilled and
			// no-status conditions.
			string sql = $@"SELECT Service_ID, Service_BOID
FROM terpServices 
WHERE Service_Project_ID = {m_ProjectID}
AND Service_SalesDocument_ID IS NULL
AND Service_Status_Dimension_ID IS NULL
AND Service_BOID = {Constants.CustomerServices.Objects.Service.Id}";
	// A task rule needs that task to be completed; a project rule needs the whole project to be
	// completed.
	if (m_ProjectTaskID != 0)
			{
				sql += $@"
AND EXISTS (
  SELECT 1 
  FROM terpProjectsTasks
  WHERE Service_ProjectTask_ID = ProjectTask_ID
  AND ProjectTask_ID = {m_ProjectTaskID}
  AND ProjectTask_Status_Dimension_ID = {Constants.Projects.Dimensions.ProjectTaskStatusCompleted.Id}
)";
			}
			else
			{
				sql += $@"
AND EXISTS (
  SELECT 1 
  FROM terpProjects 
  WHERE Service_Project_ID = Project_ID
  AND Project_Status_Dimension_ID = {Constants.Projects.Dimensions.ProjectStatusCompleted.Id}
)";
			}
			if (alreadyInviocedServicesIDs.Any())
			{
				sql += "\r\nAND Service_ID NOT IN (" + String.Join(",", alreadyInviocedServicesIDs) + ")";
			}
			return sql;
		}

		public override void UpdateRule()
		{
	base.UpdateRule();
	// Runs only once: after the execution date is stamped, the item is switched inactive.
	Properties["ProjectInvoicingRuleItem_Active"].Value = 0;
		}

		protected override void OnBeforeSave(ref bool Cancel)
		{
			base.OnBeforeSave(ref Cancel);
			string sql = "SELECT COUNT(*) FROM terpProjectInvoicingRulesItems WHERE ProjectInvoicingRuleItem_ProjectInvoicingRule_ID = " + Properties["ProjectInvoicingRuleItem_ProjectInvoicingRule_ID"].Value + " AND  ProjectInvoicingRuleItem_BOID = " + Properties["ProjectInvoicingRuleItem_BOID"].Value;
			// A saved item has a non-zero ID and is excluded so that it does not count itself; a
			// new item with ID 0 counts every existing match.
			if (ID != 0)
	{
		sql += " AND ProjectInvoicingRuleItem_ID <> " + ID;
	}
			// check if rule is unique
			if (Convert.ToInt32(Portal.GetSQLValue(sql)) > 0)
			{
				throw new BW2CancelledException("ProjectInvoicingRuleOnTheEndExists");
			}
		}
	}

}
