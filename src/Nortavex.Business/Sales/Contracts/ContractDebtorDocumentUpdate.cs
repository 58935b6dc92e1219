using System.Collections.Generic;

namespace Nortavex.Business.Sales.Contracts
{
    /// <summary>
    /// A debtor document that a change of version dates touches, with the days of its period
    /// that the change affects.
    /// </summary>
    public class ContractDebtorDocumentUpdate
    {
        public ContractDebtorDocumentUpdate(ContractDebtorDocumentInfo document, IEnumerable<UnboundedDateTimeInterval> affectedIntervals)
        {
            Document = document;
            AffectedIntervals = affectedIntervals;
        }

        public ContractDebtorDocumentInfo Document { get; }

        public IEnumerable<UnboundedDateTimeInterval> AffectedIntervals { get; }
    }
}
