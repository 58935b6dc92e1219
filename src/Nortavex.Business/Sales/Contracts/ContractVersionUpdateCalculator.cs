/*
 * Recomputes a contract's chain of versions after one version is added, deleted or re-dated, then
 * finds the debtor documents whose periods the change touches. Each edit loads the versions,
 * applies the edit to a list of clones, and passes both lists to GetModifiedVersions. That method
 * pairs clones with loaded versions by VersionId, derives every end date from the start dates and
 * keeps only new or changed pairs. GetAffectedDebtorDocuments then intersects those pairs'
 * affected intervals with each document's period.
 */
using System.Collections.Generic;
using System.Linq;

namespace Nortavex.Business.Sales.Contracts
{
    public class ContractVersionUpdateCalculator
    {
        private readonly IContractVersionRepository repository;

        public ContractVersionUpdateCalculator(IContractVersionRepository repository)
        {
            this.repository = repository;
        }

        public IEnumerable<ContractVersionInfoUpdate> AddVersion(long contractId, System.DateTime startDate)
        {
            if (startDate == System.DateTime.MinValue)
                throw new System.ArgumentException("startDate");

            var originalVersions = repository.LoadAllVersions(contractId).ToList();
            var versions = originalVersions.Select(v => v.Clone()).ToList();
            // The new version gets only ContractId and StartDate. Its VersionId keeps its default
            // value, so GetModifiedVersions pairs it with an original only if a loaded version has
            // that same id.
            versions.Add(new ContractVersionInfo { ContractId = contractId, StartDate = startDate });
            
            return GetModifiedVersions(originalVersions, versions);
        }

        public IEnumerable<ContractVersionInfoUpdate> DeleteVersion(long contractId, long versionId)
        {
            if (versionId == 0)
                throw new System.ArgumentException("versionId");

            var originalVersions = repository.LoadAllVersions(contractId).ToList();
            var versions = originalVersions.Select(v => v.Clone()).ToList();
            // Single throws unless exactly one version has the id. The removed version produces no
            // update; the earlier neighbour's recomputed end date takes over its days.
            var versionToRemove = versions.Where(v => v.VersionId == versionId).Single();
            versions.Remove(versionToRemove);
            return GetModifiedVersions(originalVersions, versions);
        }

        public IEnumerable<ContractVersionInfoUpdate> SetVersionStartDate(long contractId, long versionId, System.DateTime startDate)
        {
            if (versionId == 0)
                throw new System.ArgumentException("versionId");

            if (startDate == System.DateTime.MinValue)
                throw new System.ArgumentException("startDate");
            
            var originalVersions = repository.LoadAllVersions(contractId).ToList();
            var versions = originalVersions.Select(v => v.Clone()).ToList();
            // As in DeleteVersion, Single requires exactly one match before the start date is
            // changed.
            versions.Where(v => v.VersionId == versionId).Single().StartDate = startDate;
            return GetModifiedVersions(originalVersions, versions);
        }

        public IEnumerable<ContractDebtorDocumentUpdate> GetAffectedDebtorDocuments(IEnumerable<ContractVersionInfoUpdate> versions)
        {
            // Distinct drops intervals reported by more than one update, using the interval type's
            // equality.
            var allAffectedIntervals = versions.SelectMany(item => item.AffectedIntervals).Distinct().ToList();
            if (!allAffectedIntervals.Any())
                return Enumerable.Empty<ContractDebtorDocumentUpdate>();
            
            // All updates are taken to belong to one contract: documents are loaded only for the
            // contract of the first update.
            var debtorInvoices = repository.LoadAllDebtorDocuments(versions.First().Modified.ContractId);
            if (!debtorInvoices.Any())
                return Enumerable.Empty<ContractDebtorDocumentUpdate>();

            var updateDebtorInvoices = new List<ContractDebtorDocumentUpdate>();
            
            foreach (var invoice in debtorInvoices)
            {
                // Each affected interval is clipped to the document's period, and the document is
                // reported with only the non-empty pieces.
                var affectedInvoiceIntervals = allAffectedIntervals
                    .Select(affectedInterval => affectedInterval.GetIntersection(invoice.Period))
                    .Where(affectedInvoiceInterval => !affectedInvoiceInterval.IsEmpty).ToList();
                
                if (affectedInvoiceIntervals.Any())
                    updateDebtorInvoices.Add(new ContractDebtorDocumentUpdate(invoice, affectedInvoiceIntervals));
            }
            
            return updateDebtorInvoices;
        }
        
        private IEnumerable<ContractVersionInfoUpdate> GetModifiedVersions(IEnumerable<ContractVersionInfo> originalVersions, IEnumerable<ContractVersionInfo> versions)
        {
            if (!versions.Any())
                return Enumerable.Empty<ContractVersionInfoUpdate>();
            
            // Acts as a left join: each version is paired with the loaded version that has the
            // same VersionId, or with null when there is none, which makes the update new.
            var versionUpdates = versions
                .SelectMany(
                    version => originalVersions.Where(i => i.VersionId == version.VersionId).DefaultIfEmpty(),
                    (version, originalVersion) => new ContractVersionInfoUpdate(version, originalVersion));

            System.DateTime? endDate = null;
            // Walks from the latest start to the earliest: the latest version gets a null (open)
            // end, and each earlier one ends the day before the next one starts. endDate is
            // captured and changed inside the lambda, so the sequence must be enumerated once and
            // in order, which ToList does.
            return versionUpdates.OrderByDescending(i => i.Modified.StartDate).Select(i =>
            {
                // Because of the descending order, this fires only when two versions share a start
                // date. For example, with two versions starting 2020-03-01, the first gets an open
                // end and sets endDate to 2020-02-29, which is before the second one's start.
                if (endDate != null && endDate < i.Modified.StartDate)
                {
                    var exception = new LocalizableException("ContractVersionInconsistentEndDate", "Contract version with start date [{start}] cannot be updated to end on [{end}]");
                    exception.LocalizableMessage.SetDateTime("start", i.Modified.StartDate);
                    exception.LocalizableMessage.SetDateTime("end", endDate.Value);
                    throw exception;
                }
                // End dates are written onto the modified versions themselves, so the returned
                // updates carry them.
                i.Modified.EndDate = endDate;
                endDate = i.Modified.StartDate.AddDays(-1);
                return i;
            }).Where(item => item.HasChanged).ToList();
        }
    }
}
