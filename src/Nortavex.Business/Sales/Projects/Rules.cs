/*
 * Handles one project invoicing rule and its dated items. GetActiveRuleItems opens the due items
 * as Rule objects, and CreateInvoices walks them in order. Each item is asked for services,
 * invoice lines and whether it needs a new invoice, and the results go through the shared
 * InvoiceGenerator. Service IDs taken by earlier items are kept and passed to later items of this
 * rule. Updated items are saved into the current invoice's script.
 */
using OblaTec.BusinessSuite.Projects;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Tools;
using System;
using System.Collections.Generic;
using Nortavex.Business;
using static Nortavex.Business.Constants.Projects.Objects;
using OblaTec.BusinessSuite.Sales.Documents;
using Microsoft.VisualBasic;
using static Nortavex.Business.Constants.Sales;

namespace Nortavex.Business.Sales.Projects
{
    internal class Rules
    {
        private List<Rule> m_Rules;
        private DBScript m_dbs;
        private ProjectBase m_Project;
        private long m_ProjectTaskID;
        private decimal m_limit;
        private decimal m_sum;
        private long m_RuleID;
        private List<long> m_invoicedServicesIDs;
        private InvoiceGenerator m_InvoiceGenerator;

        public Rules(InvoiceGenerator invoiceGenerator, long ruleID, decimal limit, decimal sum, DBScript dbs, ProjectBase pr, long projectTaskID = 0)
        {
            m_InvoiceGenerator = invoiceGenerator;
            m_RuleID = ruleID;
            m_dbs = dbs;
            m_Project = pr;
            m_ProjectTaskID = projectTaskID;
            m_Rules = new List<Rule>();
            m_limit = limit;
            m_sum = sum;
            m_invoicedServicesIDs = new List<long>();
        }

        /// <summary>
        /// Selects active items of this rule dated on or before date, plus upon-completion items
        /// whatever their date. Items without a date sort as if dated a hundred years later, so
        /// they come last. Ties go to the higher Calculation value first.
        /// </summary>
        public void GetActiveRuleItems(DateTime date)
        {
            string sql = $@"SELECT terpProjectInvoicingRulesItems.*, tbw2Items.Item_Guid
FROM terpProjectInvoicingRulesItems
JOIN tbw2Items ON terpProjectInvoicingRulesItems.ProjectInvoicingRuleItem_BOID = tbw2Items.Item_ID
WHERE ProjectInvoicingRuleItem_Active = 1
AND ProjectInvoicingRuleItem_ProjectInvoicingRule_ID = {m_RuleID}
AND 
(
  ProjectInvoicingRuleItem_Date <= {BusinessProperty.GetTimeStamp(date, DateFormat.GeneralDate)}
  OR
  ProjectInvoicingRuleItem_BOID = {InvoicingRuleUponCompletion.Id}
)
ORDER BY COALESCE(ProjectInvoicingRuleItem_Date, {BusinessProperty.GetTimeStamp(date.AddYears(100), DateFormat.GeneralDate)}), " +
 "ProjectInvoicingRuleItem_Calculation DESC";
            Table rulesPerProject = m_Project.Portal.GetTable(sql);
            for (int i = 0; i < rulesPerProject.RowCount; i++)
            {
                Rule r = GetRule(rulesPerProject, i, m_Project, m_ProjectTaskID);
                m_Rules.Add(r);
            }
        }

        /// <summary>
        /// Opens each item and binds it to the project and this rule's task; an override can change
        /// how items are obtained.
        /// </summary>
        protected virtual Rule GetRule(Table t, int i, ProjectBase pr, long projectTaskID)
        {
            Rule r = (Rule)pr.OpenItem(Convert.ToInt64(t.GetValue(i, "ProjectInvoicingRuleItem_ID")));
            r.Init(pr.ID, projectTaskID);
            return r;
        }

        public void CreateInvoices()
        {
            for (int i = 0; i < m_Rules.Count; i++)
            {
                CreateInvoiceForRule(m_Rules[i]);
            }
        }

        private void CreateInvoiceForRule(Rule r)
        {
            long[] serviceIds = r.SelectServices(DateTime.Today, m_invoicedServicesIDs);
            // An item goes ahead when it finds services, or when its Calculation is 0 even without
            // services. Otherwise it is closed without being saved.
            if ((serviceIds != null && serviceIds.Length > 0) || (Convert.ToInt32(r.Properties["ProjectInvoicingRuleItem_Calculation"].Value) == 0))
            {
                if (serviceIds != null && serviceIds.Length > 0)
                {
                    // The recorded IDs are passed to SelectServices for every later item of this
                    // rule.
                    m_invoicedServicesIDs.AddRange(serviceIds);
                }
                if (m_InvoiceGenerator.CurrentInvoice == null || r.NeedsNewInvoice(m_InvoiceGenerator.CurrentInvoice.Value.inv))
                {
                    // CreateInvoiceBO uses today when the item's document date comes back as
                    // DateTime.MinValue.
                    m_InvoiceGenerator.CreateInvoiceBO(m_ProjectTaskID, m_limit, m_sum, r.Properties["ProjectInvoicingRuleItem_SalesDocument_Date"].ValueAsDateTime);
                }
                // Once the task's values are registered this has no effect, since SetSumAndLimit
                // keeps the first ones.
                m_InvoiceGenerator.SetLimitAndSum(m_ProjectTaskID, m_limit, m_sum);
                m_InvoiceGenerator.AddInvoiceLines(m_ProjectTaskID, r.CreateInvoiceLines(m_InvoiceGenerator.CurrentInvoice.Value.inv));
                if (serviceIds != null && serviceIds.Length > 0)
                {
                    OblaTec.BusinessSuite.Sales.Documents.AddServices service = (OblaTec.BusinessSuite.Sales.Documents.AddServices)m_InvoiceGenerator.CurrentInvoice.Value.inv.CreateItem(Constants.Sales.Objects.SelectServices.Guid, false);
                    r.UpdateServices(m_InvoiceGenerator.CurrentInvoice.Value.dbs, service);
                }
                r.UpdateRule();
                // The item is saved into the current invoice's script after its lines and services
                // have been added, so it commits with that invoice.
                r.SaveAndCloseToDBScript(m_InvoiceGenerator.CurrentInvoice.Value.dbs, false);
            }
            else
            {
                r.Close();
            }
        }

        /// <summary>
        /// Used on the failure path; null entries and items already closed are skipped.
        /// </summary>
        public void CloseRuleItems()
        {
            for (int i = 0; i < m_Rules.Count; i++)
            {
                if (m_Rules[i] != null && !m_Rules[i].IsClosed)
                {
                    m_Rules[i].Close();
                }
            }
        }
    }
}
