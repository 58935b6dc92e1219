/*
 * Represents one invoicing rule item of a project and turns unbilled project services into invoice
 * lines. While the rule is edited, OnCreate, OnLayout and OnPropertyChanged keep the
 * calculation-dependent fields consistent through HideControls, and OnBeforeSave rejects
 * incomplete combinations. During billing the caller must call Init and then SelectServices, which
 * fills the parallel m_ServiceIDs and m_ServiceBOIDs arrays that CreateInvoiceLines and
 * UpdateServices later read. UpdateRule stamps the execution date, after which OnCreate opens the
 * rule read-only and OnDeleteItem refuses deletion. Subclasses override the service query and
 * UpdateRule to change when a rule fires.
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
using OblaTec.BusinessSuite.Sales.Documents;
using OblaTec.BW2Global;
using OblaTec;
using Microsoft.VisualBasic;
using Nortavex.Business.Projects;
using OblaTec.BW2Browser;

namespace Nortavex.Business.Sales.Projects
{

	public class Rule : BusinessSuiteBase
	{
		/// <summary>
		/// Parallel arrays filled by SelectServices: index i of both arrays describes the same
		/// service row, and only a non-empty query result replaces them.
		/// </summary>
		protected long[] m_ServiceIDs;
		protected long[] m_ServiceBOIDs;
		/// <summary>
		/// Set by Init; while it is zero, GetSqlForServiceSelection throws.
		/// </summary>
		protected long m_ProjectID;
		/// <summary>
		/// Zero means the rule covers the whole project; otherwise only services of this task are
		/// selected.
		/// </summary>
		protected long m_ProjectTaskID;

		public CalcTypes CalculationType
		{
			get
			{
				// The cast accepts any stored integer; a value outside CalcTypes matches neither
				// branch in HideControls and leads GetCalculationObject to its effective branch.
				return (CalcTypes)(Convert.ToInt32(Properties["ProjectInvoicingRuleItem_Calculation"].Value));
			}
		}
		#region BW2 Methods

		protected override void OnCreate()
		{
			base.OnCreate();
			// set caption for possible calculation types
			OblaTec.BW2Browser.Tools.ListItems items = new OblaTec.BW2Browser.Tools.ListItems(true);
			// Adds one list entry per CalcTypes value, captioned by a field key built from its
			// integer; for example, a value of 1 would look up
			// ProjectInvoicingRuleItem_Calculation_1.
			foreach (CalcTypes calcType in Enum.GetValues(typeof(CalcTypes)))
			{
				items.Add((int)calcType, Portal.Translation.GetFieldCurrentCaption(string.Format("ProjectInvoicingRuleItem_Calculation_{0}", (int)calcType), ""));
			}
            Properties["ProjectInvoicingRuleItem_Calculation"].ListItems = items;
            Properties["ProjectInvoicingRuleItem_Calculation"].ListStrict = true;
			// lock rule if already executed
			if (Properties["ProjectInvoicingRuleItem_ExecutedOnDate"].ValueAsDateTime != DateTime.MinValue)
			{
				// A non-default execution date is only written by UpdateRule, so an executed rule
				// opens read-only.
				ReadOnly = true;
			}
		}

		protected override void OnPropertyChanged(BusinessProperty sender, object OldValue)
		{
			base.OnPropertyChanged(sender, OldValue);
			// update forms
			if (sender.Name == "ProjectInvoicingRuleItem_Calculation" || sender.Name== "ProjectInvoicingRuleItem_ServiceGrouping_Dimension_ID")
			{
				// Both fields decide which other fields are editable, so every change to either
				// one re-runs the field locking.
				HideControls();
			}

		}

		protected override void OnLayout()
		{
			base.OnLayout();
			// Update forms
			HideControls();
		}

		protected override void OnBeforeSave(ref bool Cancel)
		{
			base.OnBeforeSave(ref Cancel);
            
            // The checks run in order and the first failing one aborts the save by throwing: an
            // effective calculation needs a service grouping, fixed costs or the maximum grouping
            // need a product, and fixed costs need a non-zero amount.
            if (CalculationType == CalcTypes.Effective && (Convert.ToInt32(Properties["ProjectInvoicingRuleItem_ServiceGrouping_Dimension_ID"].Value) == 0))
			{
                throw new BW2CancelledException("ProjectInvoicingAggregationOfServicesNotSettled");
			}

            if (CalculationType == CalcTypes.FixedCosts || (CalculationType == CalcTypes.Effective && (Properties["ProjectInvoicingRuleItem_ServiceGrouping_Dimension_ID"].ValueAsInt64 == Constants.Sales.Dimensions.ServiceAggregationMaximum.Id)))
            {
                if (Properties["ProjectInvoicingRuleItem_Product_ID"].ValueAsInt64 == 0)
                {
                    throw new BW2CancelledException("ProjectInvoicingItemNotSelected");
                }
            }

            if (CalculationType == CalcTypes.FixedCosts && Convert.ToDecimal(Properties["ProjectInvoicingRuleItem_Amount"].Value) == 0)
            {
                throw new BW2CancelledException("ProjectInvoicingAmountNotSettled");
            }
		}
		#endregion

		#region Private Methods

		private void HideControls()
		{
            // Field states are adjusted only on editable rules; a read-only rule keeps its stored
            // values untouched.
            if (!ReadOnly)
            {
                if (CalculationType == CalcTypes.FixedCosts)
                {
                    // Fixed costs do not group services, so the grouping is cleared and locked,
                    // while the amount is opened and the product controls are enabled.
                    Properties["ProjectInvoicingRuleItem_ServiceGrouping_Dimension_ID"].Value = null;
                    Properties["ProjectInvoicingRuleItem_ServiceGrouping_Dimension_ID"].ReadOnly = true;
                    Properties["ProjectInvoicingRuleItem_Amount"].ReadOnly = false;
                    UpdateProductControls(true);
                }
                else if (CalculationType == CalcTypes.Effective)
                {
                    Properties["ProjectInvoicingRuleItem_ServiceGrouping_Dimension_ID"].ReadOnly = false;
                    Properties["ProjectInvoicingRuleItem_Amount"].Value = null;
                    Properties["ProjectInvoicingRuleItem_Amount"].ReadOnly = true;
                    // Only the maximum service grouping lets the user pick a product; any other
                    // grouping disables and clears it.
                    if (Properties["ProjectInvoicingRuleItem_ServiceGrouping_Dimension_ID"].ValueAsInt64 == Constants.Sales.Dimensions.ServiceAggregationMaximum.Id)
                    {
                        UpdateProductControls(true);
                    }
                    else
                    {
                        UpdateProductControls(false);
                    }
                }
            }
		}

		private void UpdateProductControls(bool enable)
		{
			OblaTec.BW2Browser.Forms.Control control = Properties["ProjectInvoicingRuleItem_Product_ID"].FindControl();
            // Enables or disables every control on the page that hosts the product field, not only
            // the product field itself; when that field has no control on screen, only the value
            // handling below applies.
            if (control != null && control.Page != null)
            {
                for (int i = 0, loopTo = control.Page.Controls.Count - 1; i <= loopTo; i++)
                    control.Page.Controls[i].Enabled = enable;
            }
            // Disabling also clears the product, so that no hidden product stays stored for
            // OnBeforeSave and GetCalculationObject.
            if (!enable)
                Properties["ProjectInvoicingRuleItem_Product_ID"].Value = null;
        }

			#endregion

			// Initial idea for this class was to have different invoicing rules that reuses same billing code.
			#region Different rule base methods

		public virtual string GetSqlForServiceSelection(DateTime date, List<long> alreadyInviocedServicesIDs)
		{
			// A rule whose own date lies after today returns an empty string, which SelectServices
			// treats as nothing to select.
			if (Properties["ProjectInvoicingRuleItem_Date"].ValueAsDateTime > DateTime.Today)
			{
				return "";
			}
			if (m_ProjectID == 0)
			{
				throw new InvalidOperationException("Rule should have a valid project");
			}
			// Selects unbilled services (no sales document, no status) that ended before the
			// cut-off, in a project that is not marked completed; because SelectServices passes
			// midnight of the day after the billing date, a service ending at any time on that
			// date is still included.
			string sql = string.Format(@"SELECT Service_ID, Service_BOID
FROM terpServices 
JOIN terpProjects ON Service_Project_ID = Project_ID
WHERE Service_Project_ID = {0}
AND Service_SalesDocument_ID IS NULL
AND Service_Status_Dimension_ID IS NULL
AND Service_DateEnd < {1}
AND Project_Status_Dimension_ID <> {2}", m_ProjectID, BusinessProperty.GetTimeStamp(date, DateFormat.GeneralDate), Constants.Projects.Dimensions.ProjectStatusCompleted.Id);
			if (m_ProjectTaskID == 0)
			{
				// For a project-wide rule, skips services whose task has its own invoicing rule
				// with at least one item, leaving those services to the task's rule.
				sql += string.Format(@"
AND NOT EXISTS (
  SELECT ProjectInvoicingRule_Project_ID
  FROM terpProjectInvoicingRules
  WHERE ProjectInvoicingRule_Project_ID =  {0}
  AND ProjectInvoicingRule_ProjectTask_ID = Service_ProjectTask_ID
  AND EXISTS (
    SELECT ProjectInvoicingRuleItem_ID
    FROM terpProjectInvoicingRulesItems
    WHERE ProjectInvoicingRuleItem_ProjectInvoicingRule_ID = ProjectInvoicingRule_ID
  )
)", m_ProjectID);
			}
			else
			{
				sql += string.Format(@"
AND Service_ProjectTask_ID = {0}", m_ProjectTaskID);
			}
			// Service IDs already taken in this run are excluded; an empty list adds no clause.
			if (alreadyInviocedServicesIDs.Any())
			{
				sql += "\r\nAND Service_ID NOT IN (" + String.Join(",", alreadyInviocedServicesIDs) + ")";
			}
			return sql;
		}

		public void Init(long projectID, long projectTaskID)
		{
			m_ProjectID = projectID;
			m_ProjectTaskID = projectTaskID;
		}

		public virtual long[] SelectServices(DateTime date, List<long> alreadyInviocedServicesIDs)
		{
			// Example: billing at 15:30 on a given day becomes midnight of the following day, the
			// exclusive upper bound for Service_DateEnd.
			string sql = GetSqlForServiceSelection(date.AddDays(1).Date, alreadyInviocedServicesIDs);
			if (string.IsNullOrEmpty(sql))
			{
				return null;
			}
			// Null is returned both for a rule that is not yet due and for an empty result;
			// otherwise both arrays are rebuilt from the rows in query order.
			Table tbl = Portal.GetTable(sql);
			if (tbl.RowCount == 0)
				return null;
			m_ServiceIDs = new long[tbl.RowCount];
			m_ServiceBOIDs = new long[tbl.RowCount];
			for (int i = 0, loopTo = tbl.RowCount - 1; i <= loopTo; i++)
			{
				m_ServiceIDs[i] = Convert.ToInt64(tbl.GetValue(i, "Service_ID"));
				m_ServiceBOIDs[i] = Convert.ToInt64(tbl.GetValue(i, "Service_BOID"));
			}
			return m_ServiceIDs;
		}

		public void UpdateServices(DBScript dbs, AddServices addServ)
		{
			// Uses the arrays from the last SelectServices call, so this must follow it.
			addServ.MarkServicesAsInvoiced(m_ServiceBOIDs, m_ServiceIDs, dbs);
		}

		public List<BusinessItem> CreateInvoiceLines(Invoice invoice)
		{
			// Builds the calculation from the current field values and passes it the services
			// selected earlier; SelectServices must have run first.
			var calc = GetCalculationObject();
			return calc.CreateInvoiceLines(m_ServiceBOIDs, m_ServiceIDs, invoice);
		}

		public virtual bool NeedsNewInvoice(Invoice invoice)
		{
			// A new invoice is needed whenever the current invoice's date differs from the sales
			// document date that this rule specifies.
			return invoice.Properties["SalesDocument_Date"].ValueAsDateTime != Properties["ProjectInvoicingRuleItem_SalesDocument_Date"].ValueAsDateTime;
		}

		protected virtual ICalculation GetCalculationObject()
		{
            // Every calculation type other than FixedCosts gets the effective calculation.
            if (CalculationType == CalcTypes.FixedCosts)
            {
                return new FixedCostCalculation(Convert.ToDecimal(Properties["ProjectInvoicingRuleItem_Amount"].Value), Convert.ToInt64(Properties["ProjectInvoicingRuleItem_Product_ID"].Value), Convert.ToInt64(Properties["ProjectInvoicingRuleItem_ProductVariant_ID"].Value));
            }
            else
            {
                return new EffectiveCalculation(Convert.ToInt64(Properties["ProjectInvoicingRuleItem_ServiceGrouping_Dimension_ID"].Value), Convert.ToInt64(Properties["ProjectInvoicingRuleItem_Product_ID"].Value), Convert.ToInt64(Properties["ProjectInvoicingRuleItem_ProductVariant_ID"].Value));
            }
		}

		private void UpdateExecDate()
		{
			Properties["ProjectInvoicingRuleItem_ExecutedOnDate"].Value = DateTime.Now;
		}

		public virtual void UpdateRule()
		{
			// OnCreate may have made an executed rule read-only, so the rule is unlocked before
			// the execution time is written.
			ReadOnly = false;
			UpdateExecDate();
		}

		public static void OnDeleteItem(long ItemID, BusinessObjectInfo BOI, DeleteInfo DeleteInfo)
		{
			// Looks up the stored execution date; any value other than DateTime.MinValue blocks
			// the deletion.
			if (Convert.ToDateTime(BOI.Portal.GetSQLValue("SELECT ProjectInvoicingRuleItem_ExecutedOnDate FROM terpProjectInvoicingRulesItems WHERE ProjectInvoicingRuleItem_ID = " + ItemID)) != DateTime.MinValue)
			{
                throw new BW2CancelledException("ProjectInvoicingRuleHasInvoices");
            }
        }     
        #endregion
    }

}
