/*
 * Computes, for one contract version, how far the debtor documents already issued for overlapping
 * billing periods differ from what that version would bill. The contract's debtor documents are
 * loaded, kept when their period intersects the version, and grouped by period. In each group a
 * baseline invoice is chosen. CreateDifferences compares the version with the baseline's version
 * and appends a cancellation sub-tree for each document of another version in that period.
 * CreateDifferencesToPreviousVersion compares instead with the version directly before it. Both
 * return an empty sequence when no overlapping document belongs to another version, and a zero
 * entry with a null Difference for periods that already hold a document of this version.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Nortavex.Business;

namespace Nortavex.Business.Sales.Contracts
{
    /// <summary>
    /// Result for one billing period. Difference is null and DifferentialDocumentAmount is zero
    /// when that period already holds a document of the version.
    /// </summary>
    public class DebtorDocumentDifference
    {
        public ContractDebtorDocumentInfo Document { get; set; }

        public DocumentDifferenceCalculator.DocumentSumItem Difference { get; set; }

        /// <summary>
        /// Total of Difference as computed by DocumentDifferenceCalculator.CalculateTotalAmount.
        /// </summary>
        public decimal DifferentialDocumentAmount { get; set; }
    }

	public class DebtorDocumentDifferenceCalculator
	{
        private IContractVersionRepository Repository { get; }
        private IRoundingRule PriceRoundingRule { get; }
        /// <summary>
        /// Used only to build the names of cancellation sub-trees.
        /// </summary>
        private LocalizableMessage.ITranslator Translator { get; }
        private DocumentDifferenceCalculator DocumentDifferenceCalculator { get; }

        public DebtorDocumentDifferenceCalculator(IContractVersionRepository repository, IRoundingRule priceRoundingRule, LocalizableMessage.ITranslator translator)
        {
            Repository = repository;
            PriceRoundingRule = priceRoundingRule;
            Translator = translator;
            // The inner calculator shares this instance's repository and rounding rule.
            DocumentDifferenceCalculator = new DocumentDifferenceCalculator(repository, priceRoundingRule);
        }

        /// <summary>
        /// Yields one entry per period group, so the caller gets one result per affected billing
        /// period.
        /// </summary>
        public IEnumerable<DebtorDocumentDifference> CreateDifferences(ContractVersionInfo version)
        {
            var documentsAffectedOnDifferentialPeriod = FindAffectedDocumentsByPeriod(version);
            if (documentsAffectedOnDifferentialPeriod == null)
            {
                return Enumerable.Empty<DebtorDocumentDifference>();
            }

            var differences = new List<DebtorDocumentDifference>();

            foreach (var documentsOnPeriod in documentsAffectedOnDifferentialPeriod)
            {
                var difference = CreateDifferencePerPeriod(version, documentsOnPeriod);
                differences.Add(difference);
            }

            return differences;
        }

        /// <summary>
        /// Same grouping as CreateDifferences, but each period is compared with the immediately
        /// preceding version, and no cancellations are added.
        /// </summary>
        public IEnumerable<DebtorDocumentDifference> CreateDifferencesToPreviousVersion(ContractVersionInfo version)
        {
            var documentsAffectedOnDifferentialPeriod = FindAffectedDocumentsByPeriod(version);
            if (documentsAffectedOnDifferentialPeriod == null)
            {
                return Enumerable.Empty<DebtorDocumentDifference>();
            }

            var differences = new List<DebtorDocumentDifference>();

            foreach (var documentsOnPeriod in documentsAffectedOnDifferentialPeriod)
            {
                var difference = CreateDifferenceToPreviousVersionPerPeriod(version, documentsOnPeriod);
                differences.Add(difference);
            }

            return differences;
        }

        private DebtorDocumentDifference CreateDifferencePerPeriod(ContractVersionInfo version, IEnumerable<ContractDebtorDocumentInfo> documents)
        {
            var invoiceForPeriod = FindGeneratedInvoiceForPeriod(documents);

            // If the version already has a document in this period, nothing further is billed,
            // even when other documents share the period.
            if (documents.Any(document => document.VersionId == version.VersionId))
            {
                return new DebtorDocumentDifference
                {
                    Document = invoiceForPeriod,
                    Difference = null,
                    DifferentialDocumentAmount = decimal.Zero
                };
            }

            // Adds one day so the count includes both period ends.
            var priceComponentDurationInDays = Convert.ToInt32(invoiceForPeriod.Period.TotalDuration.TotalDays + 1);
            // Counts the days the version is active within the period, from the later of period
            // start and version start through period end.
            var versionDurationInDaysUntilPeriodEnd = GetVersionDurationInDaysUntilPeriodEnd(invoiceForPeriod.Period, version);
            var difference = DocumentDifferenceCalculator.CreateDifference(version.VersionId, invoiceForPeriod.VersionId, priceComponentDurationInDays, versionDurationInDaysUntilPeriodEnd);

            // Every document whose version differs from the baseline's gets its own cancellation
            // sub-tree. The baseline's own version is already covered by the difference above.
            foreach (var document in documents.Where(document => document.VersionId != invoiceForPeriod.VersionId).ToList())
            {
                var cancellationStart = invoiceForPeriod.Period.Start > document.Version.StartDate
                    ? invoiceForPeriod.Period.Start
                    : document.Version.StartDate;
                // Example: a period from day 1 to day 30 and a document version starting on day 11
                // give (30 - 11) + 1 = 20 days to cancel.
                var cancellationDurationInDaysUntilPeriodEnd = Convert.ToInt32((invoiceForPeriod.Period.End - cancellationStart).TotalDays) + 1;
                var cancellation = DocumentDifferenceCalculator.CreateCancellationDifference(document, cancellationDurationInDaysUntilPeriodEnd, versionDurationInDaysUntilPeriodEnd);
                // Credit note amounts are inverted, so their cancellation has the opposite sign to
                // an invoice's.
                if (document.DocumentType == ContractDebtorDocumentType.CreditNote)
                {
                    DocumentDifferenceCalculator.InvertAmounts(cancellation);
                }
                var cancellationName = new LocalizableMessage("CreateDifferentialInvoice.CancellationSubTotalName", "Cancellation for differential document [{document}]");
                cancellationName.SetInt32("document", document.DocumentNumber);
                cancellation.Name = cancellationName.GetTranslatedMessage(Translator);
                // The cancellation becomes one more child sub-tree of the difference, so
                // CalculateTotalAmount includes it.
                difference.Add(cancellation);
            }

            return new DebtorDocumentDifference
            {
                Document = invoiceForPeriod,
                Difference = difference,
                DifferentialDocumentAmount = DocumentDifferenceCalculator.CalculateTotalAmount(difference)
            };
        }

        private DebtorDocumentDifference CreateDifferenceToPreviousVersionPerPeriod(ContractVersionInfo version, IEnumerable<ContractDebtorDocumentInfo> documents)
        {
            var invoiceForPeriod = FindGeneratedInvoiceForPeriod(documents);

            if (documents.Any(document => document.VersionId == version.VersionId))
            {
                return new DebtorDocumentDifference
                {
                    Document = invoiceForPeriod,
                    Difference = null,
                    DifferentialDocumentAmount = decimal.Zero
                };
            }

            // The previous version is the one with the latest start date before this version's
            // start.
            var previousVersion = Repository.LoadAllVersions(version.ContractId)
                .Where(v => v.StartDate < version.StartDate)
                .OrderByDescending(v => v.StartDate)
                .FirstOrDefault();

            if (previousVersion == null)
            {
                throw new InvalidOperationException($"Cannot find previous version for version starting on [{version.StartDate:yyyy-MM-dd}]");
            }
            // The previous version must end exactly on the day before this version starts. A gap
            // or an overlap throws instead of producing a difference.
            if (previousVersion.EndDate != version.StartDate.AddDays(-1))
            {
                throw new InvalidOperationException($"Previous version ends on [{previousVersion.EndDate:yyyy-MM-dd}] for version starting on [{version.StartDate:yyyy-MM-dd}]");
            }

            var priceComponentDurationInDays = Convert.ToInt32(invoiceForPeriod.Period.TotalDuration.TotalDays + 1);
            var versionDurationInDaysUntilPeriodEnd = GetVersionDurationInDaysUntilPeriodEnd(invoiceForPeriod.Period, version);
            var difference = DocumentDifferenceCalculator.CreateDifference(version.VersionId, previousVersion.VersionId, priceComponentDurationInDays, versionDurationInDaysUntilPeriodEnd);
            return new DebtorDocumentDifference
            {
                Document = invoiceForPeriod,
                Difference = difference,
                DifferentialDocumentAmount = DocumentDifferenceCalculator.CalculateTotalAmount(difference)
            };
        }

        /// <summary>
        /// Returns null, not an empty lookup, when every intersecting document belongs to this
        /// version; both public methods turn that null into an empty result.
        /// </summary>
        private ILookup<DateTimeInterval, ContractDebtorDocumentInfo> FindAffectedDocumentsByPeriod(ContractVersionInfo version)
        {
            // find all documents whose period intersects with our version
            var documentsAffectedOnDifferentialPeriod = Repository.LoadAllDebtorDocuments(version.ContractId)
                .ToList()
                .Where(document => !version.Interval.GetIntersection(document.Period).IsEmpty)
                .ToList();
            // return null if all affected documents belong to the selected version
            if (!documentsAffectedOnDifferentialPeriod.Where(document => document.VersionId != version.VersionId).Any())
            {
                return null;
            }
            // return all documents against their period
            return documentsAffectedOnDifferentialPeriod.ToLookup(document => document.Period, document => document);
        }

        private ContractDebtorDocumentInfo FindGeneratedInvoiceForPeriod(IEnumerable<ContractDebtorDocumentInfo> documents)
        {
            // Orders by version start date, then DocumentId, so the earliest version comes first
            // and, within a version, later documents follow.
            var orderedDocuments = documents.OrderBy(document => document.Version.StartDate).ThenBy(document => document.DocumentId).ToList();
            var result = orderedDocuments.FirstOrDefault();
            if (result == null)
            {
                return null;
            }

            // The baseline ends up as the last invoice of the earliest version. Documents of later
            // versions are passed over.
            foreach (var document in orderedDocuments.Skip(1))
            {
                // same version, take the later invoice
                if (document.VersionId == result.VersionId
                    && document.DocumentType == ContractDebtorDocumentType.Invoice)
                {
                    result = document;
                }
            }
            // Throws when the earliest version has no invoice in this group, for example when it
            // has only a credit note.
            if (result.DocumentType != ContractDebtorDocumentType.Invoice)
            {
                throw new InvalidOperationException("First debtor document generated from the contract should be an invoice");
            }
            return result;
        }

        private int GetVersionDurationInDaysUntilPeriodEnd(DateTimeInterval period, ContractVersionInfo version)
        {
            var versionDurationPeriodStart = period.Start > version.StartDate
                ? period.Start
                : version.StartDate;
            // Example: a period from day 1 to day 30 and a version starting before day 1 give (30
            // - 1) + 1 = 30 days. A version starting on day 21 gives 10.
            return Convert.ToInt32((period.End - versionDurationPeriodStart).TotalDays) + 1;
        }
    }
}
