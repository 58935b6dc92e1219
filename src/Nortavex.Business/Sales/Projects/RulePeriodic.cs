/*
 * Recurring invoicing rule: after each execution UpdateRule stamps the run and moves the rule date
 * forward by the recurrence period, so the base query, which returns nothing for rules dated after
 * today, waits until the next due date. An executed rule stays editable except for the fields that
 * define period, date, calculation, amount, grouping and product.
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
	public class RulePeriodic : Rule
	{
		#region BW2 methods

		protected override void OnCreate()
		{
			base.OnCreate();
			// Lock rule if already executed
			if (Properties["ProjectInvoicingRuleItem_ExecutedOnDate"].ValueAsDateTime != DateTime.MinValue)
			{
				// Lifts the whole-item read-only state set by the base OnCreate so other fields of
				// an executed rule can still be changed, while the fields below stay locked.
				ReadOnly = false;
				Properties["ProjectInvoicingRuleItem_Period_Dimension_ID"].ReadOnly = true;
				Properties["ProjectInvoicingRuleItem_Date"].ReadOnly = true;
				Properties["ProjectInvoicingRuleItem_Calculation"].ReadOnly = true;
				Properties["ProjectInvoicingRuleItem_Amount"].ReadOnly = true;
				Properties["ProjectInvoicingRuleItem_ServiceGrouping_Dimension_ID"].ReadOnly = true;
				Properties["ProjectInvoicingRuleItem_Product_ID"].ReadOnly = true;
			}
		}
		#endregion

		#region Overrides

		private void UpdateDueDate()
		{
			BusinessProperty DueProp = Properties["ProjectInvoicingRuleItem_Date"];
			// An empty rule date counts as today.
			DateTime dueDate = DueProp.IsEmpty ? DateTime.Today : DueProp.ValueAsDateTime.Date;
			long invPeriod = Properties["ProjectInvoicingRuleItem_Period_Dimension_ID"].ValueAsInt64;
			int iAmountOfMonths = 0;
			// Month, quarter, half year and year map to 1, 3, 6 and 12 months; any other period
			// leaves 0.
			if (invPeriod == Constants.Projects.Dimensions.InvoicingRecurrencePatternMonth.Id)
			{
				iAmountOfMonths = 1;
			}
			else if (invPeriod == Constants.Projects.Dimensions.InvoicingRecurrencePatternQuarter.Id)
			{
				iAmountOfMonths = 3;
			}
			else if (invPeriod == Constants.Projects.Dimensions.InvoicingRecurrencePatternHalfYear.Id)
			{
				iAmountOfMonths = 6;
			}
			else if (invPeriod == Constants.Projects.Dimensions.InvoicingRecurrencePatternYear.Id)
			{
				iAmountOfMonths = 12;
			}
			// Always advances at least once and repeats until the date reaches today or later.
			// Example: a monthly rule dated two and a half months ago moves three times and lands
			// about two weeks ahead, while a quarterly rule dated next week still moves three
			// months on. With 0 months the loop stops after one pass and leaves the date
			// unchanged.
			do
			{
				dueDate = dueDate.AddMonths(iAmountOfMonths);
			} while (!(dueDate >= DateTime.Today || iAmountOfMonths == 0));
			DueProp.Value = dueDate;
		}

		public override void UpdateRule()
		{
			base.UpdateRule();
			// Stamps the execution first, then advances the due date.
			UpdateDueDate();
		}
		#endregion
	}

}
