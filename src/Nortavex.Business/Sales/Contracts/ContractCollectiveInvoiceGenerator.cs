/*
 * Builds one collective invoice per group of contracts. For each group with source documents, it
 * resolves the contracts to their invoicing sources, and a new conversion writes into a fresh
 * transactional script, which is then executed. The caller's progress callback is fed in two ways:
 * while a group converts, scaled into that group's share, and again after each group commits.
 * Cancellation is checked only between groups, so a running group always finishes.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using OblaTec.BW2Browser;
using OblaTec.BusinessSuite.Sales.Documents;

namespace Nortavex.Business.Sales.Contracts
{
    /// <summary>
    /// Writes one collective invoice per group of contracts, each in its own committed script, so
    /// a failure or cancellation in a later group leaves earlier invoices in place (as the
    /// delivery notes' collective generator does).
    /// </summary>
    public class ContractCollectiveInvoiceGenerator
    {
        private static readonly TraceSource ts = new TraceSource("Business.Logistics");

        public ContractCollectiveInvoiceGenerator(Portal portal)
        {
            Portal = portal;
        }

        protected Portal Portal { get; }

        public void Generate(IEnumerable<CollectiveSalesDocumentData> groups, CancellationToken cancellationToken, Action<ProgressEventArgs> progressChange)
        {
            var progressDone = 0;
            // Progress is counted in contracts, not in invoices.
            var progressTotal = groups.Sum(x => x.Count);
            ts.TraceEvent(TraceEventType.Information, 0, "Creating {0} collective invoices from {1} contracts....", groups.Count(), progressTotal);
            var repository = ContainerFactory.GetItem<IContractVersionRepository>();

            foreach (var gr in groups.Where(g => g.SourceDocuments.Any()))
            {
                var conversion = new ContractToCollectiveInvoiceConversion(Portal);
                var totalLineCount = gr.SourceDocuments.Sum(x => x.LineCount);
                // Resolved before the script is opened; a versioned contract with no version valid
                // on its next period start throws here and ends the run, while earlier groups stay
                // committed.
                var sourceIds = ContractInvoiceGenerator.GetInvoicingSourceIds(repository, gr.SourceDocuments.Select(x => x.Id));

                using (var dbs = Portal.CreateDBScript())
                {
                    dbs.AddBeginTransaction();
                    dbs.AddCommitAllTransactionsOnExecute();
                    // Large groups run on the server with a longer timeout.
                    if (totalLineCount > 50)
                    {
                        dbs.ExecuteOnServer = true;
                        // Example: 80 lines add (80 - 50) * 500 = 15000 to the script's timeout.
                        dbs.Timeout += (totalLineCount - 50) * 500;
                    }

                    // Example: with 10 contracts done, a group of 4 at Percent 0.5 reports 10 + 2
                    // = 12; Math.Min keeps the value inside the group's share.
                    EventHandler<ProgressEventArgs> handler = (sender, e) =>
                        progressChange(new ProgressEventArgs(progressDone + Math.Min((int)(e.Percent * gr.Count), gr.Count), progressTotal, string.Empty));
                    conversion.ProgressChanged += handler;
                    try
                    {
                        conversion.ConvertDocumentsToDbs(sourceIds, null, null, dbs);
                    }
                    finally
                    {
                        // Detached in finally, so it is also removed when the conversion throws.
                        conversion.ProgressChanged -= handler;
                    }

                    dbs.Execute();
                }

                progressDone += gr.Count;
                progressChange(new ProgressEventArgs(progressDone, progressTotal, $"{progressDone} / {progressTotal}"));
                // Checked only after a group is committed and its progress reported.
                if (cancellationToken.IsCancellationRequested)
                {
                    return;
                }
            }
        }
    }
}
