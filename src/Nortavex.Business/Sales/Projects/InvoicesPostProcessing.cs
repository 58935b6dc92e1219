/*
 * Checks generated invoices against project-wide and per-task amount limits and queues those with
 * lines into the caller's script. SetSumAndLimit records a limit and the amount already invoiced,
 * per task and for the whole project. SaveInvoices adds each invoice's line amounts and throws a
 * LocalizableException when a nonzero limit is exceeded. Only after all checks pass does it save
 * the lines into each invoice's own script and add that script to m_dbs.
 */
using OblaTec.BusinessSuite.Projects;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Tools;
using System;
using System.Collections.Generic;
using Nortavex.Business;
using static Nortavex.Business.Constants;
using static Nortavex.Business.Constants.Sales;
using Nortavex.DocumentServer;

namespace Nortavex.Business.Sales.Projects
{
    internal class InvoicesPostProcessing : IInvoicesPostProcessing
    {
        private ProjectBase m_Project;
        private decimal m_ProjectLimit;
        private decimal m_ProjectSum;
        private DBScript m_dbs;
        private Dictionary<long, ProjectTaskLimits> m_ProjectTaskLimits;

        public InvoicesPostProcessing(DBScript dbs, ProjectBase project)
        {
            m_dbs = dbs;
            m_Project = project;
            m_ProjectTaskLimits = new Dictionary<long, ProjectTaskLimits>();
        }

        /// <summary>
        /// The first values win: a task already in the dictionary is ignored. Task 0 sets the
        /// project values only while both are still zero, so a zero project limit and sum can be
        /// replaced by a later call.
        /// </summary>
        public void SetSumAndLimit(decimal limit, decimal sum, long projectTaskID = 0)
        {
            if (projectTaskID != 0)
            {
                if (!m_ProjectTaskLimits.ContainsKey(projectTaskID))
                {
                    ProjectTaskLimits pTaskLimits = new ProjectTaskLimits()
                    {
                        limit = limit,
                        sum = sum
                    };
                    m_ProjectTaskLimits.Add(projectTaskID, pTaskLimits);
                }
            }
            else if (m_ProjectLimit == 0 && m_ProjectSum == 0)
            {
                m_ProjectLimit = limit;
                m_ProjectSum = sum;
            }
        }

        /// <summary>
        /// Totals SalesDocumentItem_Amount over the lines; an empty list gives 0.
        /// </summary>
        private decimal GetInvoiceLinesSum(List<BusinessItem> invoiceLines)
        {
            decimal sum = 0;
            foreach (BusinessItem invItem in invoiceLines)
            {
                sum += Convert.ToDecimal(invItem.Properties["SalesDocumentItem_Amount"].Value);
            }
            return sum;
        }

        public int SaveInvoices(List<GeneratedInvoicesStruct> generatedInvoices)
        {
            if (generatedInvoices == null || generatedInvoices.Count == 0)
            {
                return 0;
            }

            // Each task's lines also count toward the project sum, including tasks with no
            // registered limit.
            foreach (GeneratedInvoicesStruct invoice in generatedInvoices)
            {
                foreach (KeyValuePair<long, List<BusinessItem>> pr in invoice.invoiceLinesByProjectTask)
                {
                    decimal invoiceLinesSum = GetInvoiceLinesSum(pr.Value);
                    if (m_ProjectTaskLimits.ContainsKey(pr.Key))
                    {
                        ProjectTaskLimits pTaskLimits = m_ProjectTaskLimits[pr.Key];
                        pTaskLimits.sum += invoiceLinesSum;
                        m_ProjectTaskLimits[pr.Key] = pTaskLimits;
                        // A limit of 0 means no limit. For example, a limit of 1000, a prior sum
                        // of 800 and new lines of 250 give 1050, which throws before any line is
                        // saved.
                        if (m_ProjectTaskLimits[pr.Key].limit != 0 && m_ProjectTaskLimits[pr.Key].sum > m_ProjectTaskLimits[pr.Key].limit)
                        {
                            LocalizableException ex = new LocalizableException("ProjectTaskLimitExceeded", "Limit by project task [{ProjectTaskId}] is exceeded.");
                            ex.LocalizableMessage.SetId("ProjectTaskId", pr.Key);
                            throw ex;
                        }
                    }
                    m_ProjectSum += invoiceLinesSum;
                }
            }

            if (m_ProjectLimit != 0 && m_ProjectSum > m_ProjectLimit)
            {
                LocalizableException ex = new LocalizableException("ProjectLimitExceeded", "Limit by project [{ProjectId}] is exceeded.");
                ex.LocalizableMessage.SetId("ProjectId", m_Project.ID);
                throw ex;
            }

            int projectInvoiceLines = 0;
            foreach (GeneratedInvoicesStruct invoice in generatedInvoices)
            {
                projectInvoiceLines = 0;
                foreach (KeyValuePair<long, List<BusinessItem>> pr in invoice.invoiceLinesByProjectTask)
                {
                    foreach (BusinessItem invItem in pr.Value)
                    {
                        invItem.SaveAndCloseToDBScript(invoice.dbs, false);
                        projectInvoiceLines++;
                    }
                }
                // Invoices already closed, such as those CreateInvoiceBO closed when a later
                // invoice started, are not closed again.
                if (!invoice.inv.IsClosed)
                {
                    invoice.inv.CloseToDBScript(invoice.dbs);
                }
                // The counter is reset for each invoice, so only an invoice with lines of its own
                // is queued.
                if (projectInvoiceLines > 0)
                {
                    m_dbs.AddScript(invoice.dbs);
                }
            }

            // The count includes invoices that had no lines, whose script was not queued.
            return generatedInvoices.Count;
        }
    }
}
