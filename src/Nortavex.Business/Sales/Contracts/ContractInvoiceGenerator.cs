using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using OblaTec.BW2Browser;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Sales.Contracts
{
    /// <summary>
    /// Generates the invoice of each contract's next invoicing period, one committed script per
    /// contract. A versioned contract is invoiced from the version that is valid on the first day
    /// of that period.
    /// </summary>
    public class ContractInvoiceGenerator
    {
        public ContractInvoiceGenerator(Portal portal)
        {
            Portal = portal;
        }

        protected Portal Portal { get; }

        public void Generate(IEnumerable<ItemUniqueId> contractUniqueIds, CancellationToken cancellationToken)
        {
            foreach (var sourceId in GetInvoicingSourceIds(ContainerFactory.GetItem<IContractVersionRepository>(), contractUniqueIds.Select(c => c.Id)))
            {
                new ContractToInvoiceConversion(Portal).ConvertDocuments(new[] { sourceId }, null, null);

                if (cancellationToken.IsCancellationRequested)
                {
                    return;
                }
            }
        }

        /// <summary>
        /// The documents the invoices are made from: a plain contract itself, for a versioned
        /// contract its version whose dates (both included) hold the contract's next period start.
        /// </summary>
        internal static IEnumerable<long> GetInvoicingSourceIds(IContractVersionRepository repository, IEnumerable<long> contractIds)
        {
            var ids = contractIds.ToList();
            var versions = repository.LoadAllVersions(ids).ToLookup(v => v.ContractId);

            return ids.Select(id =>
            {
                if (!versions[id].Any())
                {
                    return id;
                }

                var version = versions[id].FirstOrDefault(v => v.Interval.Contains(v.ContractNextPeriodStartDate, IncludeEndPoints.Both));
                if (version == null)
                {
                    var exception = new LocalizableException("ContractVersionNotFoundForInvoicing", "No version of the contract is valid on [{date}]");
                    exception.LocalizableMessage.SetDateTime("date", versions[id].First().ContractNextPeriodStartDate);
                    throw exception;
                }

                return version.VersionId;
            }).ToList();
        }
    }
}
