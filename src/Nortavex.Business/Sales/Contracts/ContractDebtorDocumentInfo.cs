using System;

namespace Nortavex.Business.Sales.Contracts
{
    /// <summary>
    /// An invoice or credit note generated from a contract version, as the version repository
    /// reads it: its period runs from the invoiced period start to the period's last day
    /// (included).
    /// </summary>
    public class ContractDebtorDocumentInfo
    {
        public long ContractId { get; set; }

        public ContractVersionInfo Version { get; set; }

        public long VersionId
        {
            get { return Version.VersionId; }
        }

        public long DocumentId { get; set; }

        public int DocumentNumber { get; set; }

        public DateTimeInterval Period { get; set; }

        public int ActualInvoices { get; set; }

        public ContractDebtorDocumentType DocumentType { get; set; }

        public bool IsClosed { get; set; }
    }
}
