/*
 * Queues one background invoice-generation job for each contract ID that has a row in
 * terpSalesDocuments, then opens a job monitor. Generate splits the IDs into batches of BatchSize
 * and passes each batch to GenerateBatch. GenerateBatch reads each contract's BOID and number in
 * one query and queues that batch's job inserts into one DB script, which it executes at the end.
 * The monitor is created after all batches have run, and also when the input is empty.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using OblaTec.BW2Browser;
using Nortavex.ObjectModel;
using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants.Jobs.Objects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.JobEngine;

namespace Nortavex.Business.Sales.Contracts
{
    public class ContractInvoiceJobGenerator
    {
        private const int BatchSize = 500;

        private Portal Portal { get; }

        public ContractInvoiceJobGenerator(Portal portal)
        {
            this.Portal = portal;
        }

        /// <summary>
        /// Creates jobs for invoice generation for the given contracts. The number of jobs is the number of contracts.
        /// </summary>
        public void Generate(IEnumerable<ItemUniqueId> contractUniqueIds)
        {
            // Each pass re-checks what is left of the sequence. For example, 1200 IDs give batches
            // of 500, 500 and 200, and the loop ends once Skip leaves nothing.
            while (contractUniqueIds.Any()) {
                GenerateBatch(contractUniqueIds.Take(BatchSize));

                contractUniqueIds = contractUniqueIds.Skip(BatchSize);
            }

            var monitor = this.Portal.CreateItem(JobMonitor.Guid);
            monitor.Show();
            monitor.Host.AllowHide = true;
        }

        protected void GenerateBatch(IEnumerable<ItemUniqueId> contractUniqueIds)
        {
            var contractNumberQueryResult = Portal
                .GetTable(@"SELECT SalesDocument_ID, SalesDocument_BOID
, SalesDocument_Number
FROM terpSalesDocuments
WHERE SalesDocument_ID IN (" + String.Join(",", contractUniqueIds.Select(x => x.Id)) + ")")
                .GetTableRows();

            // Only IDs found in terpSalesDocuments produce a row here, so the job count can be
            // lower than the number of IDs passed in.
            var contractItemInfos = contractNumberQueryResult.Select(r => new
            {
                Id = Convert.ToInt64(r["SalesDocument_ID"]),
                Boid = Convert.ToInt64(r["SalesDocument_BOID"]),
                Number = Convert.ToInt64(r["SalesDocument_Number"]) // contract number
            }).ToList();

            using (var dbs = Portal.CreateDBScript()) {
                // The script opens a transaction and is set to commit on Execute, so one batch's
                // jobs are written together.
                dbs.AddBeginTransaction();
                dbs.AddCommitAllTransactionsOnExecute();

                foreach (var itemInfo in contractItemInfos) {
                    var parameters = new System.Collections.Specialized.NameValueCollection();
                    parameters["id"] = itemInfo.Id.ToString();
                    parameters["boid"] = itemInfo.Boid.ToString();
                    parameters["number"] = itemInfo.Number.ToString();

                    // Each job gets a new GUID string and the contract's ID, BOID and number as
                    // string parameters, and is queued under the current user's ID.
                    JobEngine.AddJobForItemToDBScript(
                        dbs,
                        "AbonnementGenerateInvoiceJob",
                        Guid.NewGuid().ToString(),
                        parameters,
                        Portal.User.ID,
                        String.Empty,
                        itemInfo.Id
                    );
                }

                dbs.Execute();
            }
        }
    }
}
