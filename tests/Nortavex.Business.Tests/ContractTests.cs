/*
 * Tests how adding a contract version cuts the current one and which invoiced periods it touches.
 * An in-memory repository stands in for storage: one open version from 1 January 2026 and invoices
 * for January and February. A new version starting on 28 February reaches into the February
 * invoice from that day. One starting on 1 March touches no invoice.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Nortavex.Business.Sales.Contracts;
using Xunit;

namespace Nortavex.Business.Tests
{
    public class ContractTests
    {
        /// <summary>
        /// Only the members these tests use return data. LoadItems throws, so the tests pass only
        /// while the calculator does not load items.
        /// </summary>
        private class Repository : IContractVersionRepository
        {
            public List<ContractVersionInfo> Versions = new List<ContractVersionInfo>();
            public List<ContractDebtorDocumentInfo> Documents = new List<ContractDebtorDocumentInfo>();

            /// <summary>
            /// Documents match a version by its id.
            /// </summary>
            public IEnumerable<ContractDebtorDocumentInfo> LoadVersionDebtorDocuments(long versionId) => Documents.Where(d => d.VersionId == versionId);
            /// <summary>
            /// The contract id is ignored and every document is returned.
            /// </summary>
            public IEnumerable<ContractDebtorDocumentInfo> LoadAllDebtorDocuments(long contractId) => Documents;
            /// <summary>
            /// Clones are handed out, so a version the calculator modifies is a separate object
            /// from the stored one, which the documents still reference.
            /// </summary>
            public IEnumerable<ContractVersionInfo> LoadAllVersions(long contractId) => Versions.Select(v => v.Clone());
            public IEnumerable<ContractVersionInfo> LoadAllVersions(IEnumerable<long> contractIds) => Versions.Select(v => v.Clone());
            public IEnumerable<DocumentDifferenceCalculator.DocumentItem> LoadItems(long documentId) => throw new NotSupportedException();
        }

        // A contract with one open version since 1 January and monthly invoices for January and
        // February (periods with their last day included); a new version from the given day
        // ends the first one the day before.
        [Theory]
        [InlineData("2026-02-28", "2026-02-28")]
        [InlineData("2026-03-01", null)]
        public void NewVersionAffectsTheInvoicedDaysFromItsStart(string versionStart, string affectedFrom)
        {
            var version = new ContractVersionInfo { ContractId = 1, VersionId = 10, StartDate = new DateTime(2026, 1, 1) };
            var repository = new Repository { Versions = { version } };
            repository.Documents.Add(new ContractDebtorDocumentInfo { ContractId = 1, Version = version, DocumentId = 100, DocumentNumber = 1,
                Period = new DateTimeInterval(new DateTime(2026, 1, 1), new DateTime(2026, 1, 31)) });
            repository.Documents.Add(new ContractDebtorDocumentInfo { ContractId = 1, Version = version, DocumentId = 101, DocumentNumber = 2,
                Period = new DateTimeInterval(new DateTime(2026, 2, 1), new DateTime(2026, 2, 28)) });
            var calculator = new ContractVersionUpdateCalculator(repository);

            // AddVersion returns the updates for contract 1, among them the change to version 10.
            var updates = calculator.AddVersion(1, DateTime.Parse(versionStart)).ToList();
            // The affected documents are derived from the updates alone.
            var affected = calculator.GetAffectedDebtorDocuments(updates).ToList();

            // Version 10 ends the day before the new start: 27 February in the first case, 28
            // February in the second.
            Assert.Equal(DateTime.Parse(versionStart).AddDays(-1), updates.Single(u => u.Modified.VersionId == 10).Modified.EndDate);
            if (affectedFrom == null)
            {
                // Ending on 28 February leaves both invoiced periods inside the old version.
                Assert.Empty(affected);
                return;
            }
            var update = Assert.Single(affected);
            Assert.Equal(101, update.Document.DocumentId);
            var interval = Assert.Single(update.AffectedIntervals);
            // The affected interval runs from the new version's start to the end of the February
            // invoice, 28 to 28 February in the first case.
            Assert.Equal(DateTime.Parse(affectedFrom), interval.Start);
            Assert.Equal(new DateTime(2026, 2, 28), interval.End);
        }
    }
}
