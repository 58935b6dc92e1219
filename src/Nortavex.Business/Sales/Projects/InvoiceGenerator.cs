/*
 * Drives automatic invoicing for one project. CreateInvoicesForProject loads the project's
 * invoicing rules and lets each Rules object create invoices through CreateInvoiceBO and
 * AddInvoiceLines. It then passes all generated invoices to the post-processing object, which
 * checks limits and queues their scripts. Each generated invoice carries its own transactional
 * DBScript and its lines grouped by project task. CurrentInvoice receives new lines until a rule
 * item asks for a new invoice.
 */
using OblaTec.BusinessSuite.Projects;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Tools;
using System;
using System.Collections.Generic;
using System.Linq;
using Nortavex.Business;
using static Nortavex.Business.Constants.Projects;
using System.Data;
using OblaTec.BusinessSuite.Sales.Documents;
using Microsoft.VisualBasic;
using static Nortavex.Business.Constants.Sales;
using OblaTec.BW2Browser.Infos;

namespace Nortavex.Business.Sales.Projects
{
    internal class InvoiceGenerator
    {
        private ProjectBase m_Project;
        private List<Rules> m_Rules;
        private DBScript m_dbs;
        private IInvoicesPostProcessing m_InvoicesPostProcessing;
        private List<GeneratedInvoicesStruct> m_GeneratedInvoices;
        /// <summary>
        /// GeneratedInvoicesStruct is a value type, so CurrentInvoice.Value is a copy. Its
        /// dictionary is shared by reference, which lets AddInvoiceLines fill the same entry held
        /// in m_GeneratedInvoices.
        /// </summary>
        public GeneratedInvoicesStruct? CurrentInvoice { get; private set; }

        public InvoiceGenerator(ProjectBase project, DBScript dbs)
        {
            m_Project = project;
            m_Rules = new List<Rules>();
            m_dbs = dbs;
            m_GeneratedInvoices = new List<GeneratedInvoicesStruct>();
            m_InvoicesPostProcessing = GetInvoicesPostProcessingObject(m_Project, m_dbs);
        }

        /// <summary>
        /// Called from the constructor, so an override runs before any derived constructor body.
        /// </summary>
        protected virtual IInvoicesPostProcessing GetInvoicesPostProcessingObject(ProjectBase project, DBScript dbs)
        {
            return new InvoicesPostProcessing(dbs, project);
        }

        /// <summary>
        /// Loads every invoicing rule of the project, ordered by task ID. InvoicedSum totals the
        /// project's existing sales documents, limited to the rule's task when it has one. A row
        /// whose task ID converts to 0 also supplies the project-wide limit and sum. m_Rules is
        /// never cleared, so a second call appends the rules again.
        /// </summary>
        private void GetActiveRules()
        {
            string sql = "SELECT *, " +
                            " (SELECT SUM(SalesDocument_AmountTotal) FROM terpSalesDocuments WHERE SalesDocument_Project_ID = ProjectInvoicingRule_Project_ID " +
                            " AND ((ProjectInvoicingRule_ProjectTask_ID IS NULL) OR (SalesDocument_ProjectTask_ID = ProjectInvoicingRule_ProjectTask_ID)))" +
                            " AS InvoicedSum" + 
                         " FROM terpProjectInvoicingRules " +
                            " WHERE ProjectInvoicingRule_Project_ID = " + m_Project.ID +
                            " ORDER BY ProjectInvoicingRule_ProjectTask_ID";
            Table rulesForPRoject = m_Project.Portal.GetTable(sql);
            for (int i = 0; i < rulesForPRoject.RowCount; i++)
            {
                if (Convert.ToInt64(rulesForPRoject.GetValue(i, "ProjectInvoicingRule_ProjectTask_ID")) == 0)
                {
                    m_InvoicesPostProcessing.SetSumAndLimit(Convert.ToDecimal(rulesForPRoject.GetValue(i, "ProjectInvoicingRule_MaxAmount")),
                        Convert.ToDecimal(rulesForPRoject.GetValue(i, "InvoicedSum")), 0);
                }
                Rules r = new Rules(this, Convert.ToInt64(rulesForPRoject.GetValue(i, "ProjectInvoicingRule_ID")),
                        Convert.ToDecimal(rulesForPRoject.GetValue(i, "ProjectInvoicingRule_MaxAmount")),
                        Convert.ToDecimal(rulesForPRoject.GetValue(i, "InvoicedSum")),
                        m_dbs, m_Project, Convert.ToInt64(rulesForPRoject.GetValue(i, "ProjectInvoicingRule_ProjectTask_ID")));
                m_Rules.Add(r);
            }
        }

        /// <summary>
        /// Returns the count from SaveInvoices, which is 0 when no invoice was created.
        /// </summary>
        public int CreateInvoicesForProject()
        {
            GetActiveRules();
            int returnValue = 0;
            try
            {
                for (int i = 0; i < m_Rules.Count; i++)
                {
                    // Items are loaded for today, so only items due by today and upon-completion
                    // items take part.
                    m_Rules[i].GetActiveRuleItems(DateTime.Today);
                    m_Rules[i].CreateInvoices();
                }
                returnValue = m_InvoicesPostProcessing.SaveInvoices(m_GeneratedInvoices);
            }
            catch (Exception)
            {
                // Releases the rule items left open by the failed run and frees each invoice's own
                // script before rethrowing.
                for (int i = 0; i < m_Rules.Count; i++)
                {
                    m_Rules[i].CloseRuleItems();
                }
                foreach (GeneratedInvoicesStruct invoice in m_GeneratedInvoices)
                {
                    if(invoice.dbs != null)
                        invoice.dbs.Dispose();
                }
                throw;
            }

            return returnValue;
        }

        /// <summary>
        /// Starts a new invoice and makes it current. The previous current invoice is first closed
        /// into its own script, so it takes no further lines. The header copies company, site,
        /// account and contact from the project. It uses dt as its date, or today when dt is
        /// DateTime.MinValue.
        /// </summary>
        public virtual void CreateInvoiceBO(long projectTaskID, decimal limit, decimal sum, DateTime dt)
        {
            if (CurrentInvoice != null)
            {
                CurrentInvoice.Value.inv.CloseToDBScript(CurrentInvoice.Value.dbs);
            }

            OblaTec.BusinessSuite.Sales.Documents.Invoice invoice = (OblaTec.BusinessSuite.Sales.Documents.Invoice)m_Project.CreateItem(Nortavex.Business.Constants.Sales.Objects.Invoice.Guid, false);
            invoice.Properties["SalesDocument_Company_ID"].Value = m_Project.Properties["Project_Company_ID"].Value;
            invoice.Properties["SalesDocument_CompanySite_ID"].Value = m_Project.Properties["Project_CompanySite_ID"].Value;
            invoice.Properties["SalesDocument_Account_ID"].Value = m_Project.Properties["Project_Account_ID"].Value;
            invoice.Properties["SalesDocument_AccountContact_ID"].Value = m_Project.Properties["Project_AccountContact_ID"].Value;
            invoice.Properties["SalesDocument_Project_ID"].Value = m_Project.ID;
            invoice.Properties["SalesDocument_ProjectTask_ID"].Value = projectTaskID;
            invoice.SetStatusForGeneratedInvoice();
            if (dt != DateTime.MinValue)
            {
                invoice.Properties["SalesDocument_Date"].Value = dt.Date;
            }
            else
            {
                invoice.Properties["SalesDocument_Date"].Value = DateTime.Today;
            }

            GeneratedInvoicesStruct generatedinvoice = new GeneratedInvoicesStruct()
            {
                inv = invoice,
                dbs = m_Project.Portal.CreateDBScript(),
                invoiceLinesByProjectTask = new Dictionary<long, List<BusinessItem>>()
            };
            // Each invoice's script opens its own transaction and commits on execute. This groups
            // the invoice, its lines and the rule items saved into it in one transaction.
            generatedinvoice.dbs.AddBeginTransaction();
            generatedinvoice.dbs.AddCommitAllTransactionsOnExecute();
            invoice.SaveToDBScript(generatedinvoice.dbs, false);
            m_GeneratedInvoices.Add(generatedinvoice);
            CurrentInvoice = generatedinvoice;
            // SetSumAndLimit keeps the first values per task. For task 0 it only sets them while
            // the project values are still zero.
            m_InvoicesPostProcessing.SetSumAndLimit(limit, sum, projectTaskID);
        }

        public void SetLimitAndSum(long projectTaskID, decimal limit, decimal sum)
        {
            m_InvoicesPostProcessing.SetSumAndLimit(limit, sum, projectTaskID);
        }

        /// <summary>
        /// Needs a current invoice, because CurrentInvoice.Value throws InvalidOperationException
        /// when there is none. Lines are grouped by task so that SaveInvoices can total them per
        /// task.
        /// </summary>
        public virtual void AddInvoiceLines(long projectTaskID, List<BusinessItem> generatedInvoiceLines)
        {
            if (!CurrentInvoice.Value.invoiceLinesByProjectTask.Keys.Contains(projectTaskID))
            {
                CurrentInvoice.Value.invoiceLinesByProjectTask[projectTaskID] = new List<BusinessItem>();
            }
            CurrentInvoice.Value.invoiceLinesByProjectTask[projectTaskID].AddRange(generatedInvoiceLines);
        }
    }
}
